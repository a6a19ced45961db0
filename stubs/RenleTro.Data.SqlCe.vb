' Stand-in for RenleTro.Data.SqlCeConnectionManager from the maker's RenleTro.Data library, which can't be
' had: the database members that TagObservationStore's SqlCeTagDatabase calls on its base (open, close,
' run SQL), over the System.Data.SqlServerCe stand-in. The shared value helpers (GetStringValue,
' AsValueString ...) come from SqlConnectionManager.
Imports System.Data.SqlServerCe
Imports RenleTro.Logger

Namespace RenleTro.Data

    ''' <summary>One SQL CE connection, opened by OpenDatabase and closed by CloseDatabase.</summary>
    Public Class SqlCeConnectionManager
        Inherits SqlConnectionManager

        Private mConnection As SqlCeConnection

        Public ReadOnly Property IsOpen() As Boolean
            Get
                Return mConnection IsNot Nothing AndAlso mConnection.State = ConnectionState.Open
            End Get
        End Property

        ''' <summary>Opens the database; on failure logs it and stays closed (see IsOpen).</summary>
        Public Function OpenDatabase(ByVal ConnectionString As String) As Boolean
            CloseDatabase()
            Try
                mConnection = New SqlCeConnection(ConnectionString)
                mConnection.Open()
                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Unable to open database {0}: {1}", ConnectionString, ex.Message)
                mConnection = Nothing
                Return False
            End Try
        End Function

        Public Sub CloseDatabase()
            If mConnection IsNot Nothing Then
                mConnection.Dispose()
                mConnection = Nothing
            End If
        End Sub

        ''' <summary>The caller reads and closes the reader.</summary>
        Public Function ExecuteQuery(ByVal Sql As String) As SqlCeDataReader
            Return NewCommand(Sql).ExecuteReader()
        End Function

        ''' <summary>
        ''' Returns the number of rows changed. A blank statement (the store's scripts end with one)
        ''' changes nothing and is not sent.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal Sql As String) As Integer
            If String.IsNullOrWhiteSpace(Sql) Then Return 0
            Using Command As SqlCeCommand = NewCommand(Sql)
                Return Command.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The first column of the first row, as an Integer.</summary>
        Public Function ExecuteSingleIntegerQuery(ByVal Sql As String) As Integer
            Using Command As SqlCeCommand = NewCommand(Sql)
                Return Convert.ToInt32(Command.ExecuteScalar())
            End Using
        End Function

        Private Function NewCommand(ByVal Sql As String) As SqlCeCommand
            If Not IsOpen Then Throw New InvalidOperationException("The database is not open.")
            Dim Command As SqlCeCommand = mConnection.CreateCommand()
            Command.CommandText = Sql
            Return Command
        End Function
    End Class

End Namespace
