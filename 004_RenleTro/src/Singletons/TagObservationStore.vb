' Keeps RFID tag observations in a local SQL Server Compact database file and tracks how many are
' stored, so other threads can wait until enough have accumulated. The constructor builds the file
' path and connection string, and Initialize must run next: it creates the file if absent, opens
' the connection, adds any missing tables and loads the row count. AddObservation, ReadNext and
' RemoveObservation then insert rows, fetch one row with its key, and delete by that key. Every
' count change goes through the private ObsCount setter, which sets or resets the wait handle
' against a stored limit. The nested class wraps the connection manager and holds all SQL work.
Imports System.Data.SqlServerCe
Imports RenleTro
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Data
Imports RenleTro.GalaxyTRACK.AIM

Namespace Singletons
''' <summary>
''' Owns one database file under the folder given to the constructor, plus the cached count and the
''' signal that depend on it.
''' </summary>
Friend NotInheritable Class TagObservationStore

    ''' <summary>
    ''' Combined with the constructor's baseFolder to give the full database path.
    ''' </summary>
    Private Const cObsStoreName As String = "TagObservationStoreAIM.sdf"
    ''' <summary>
    ''' IdentKey is generated by the engine, so each row has a unique key that ReadNext hands out
    ''' and RemoveObservation deletes by; ObsType holds a single character, matching the CChar read
    ''' in ReadObservation.
    ''' </summary>
    Private Const cCreateTableQuery As String = _
                            "CREATE TABLE TagObservationLog ( " & _
                            "Timestamp datetime NOT NULL, " & _
                            "TagId nvarchar(60) NOT NULL, " & _
                            "StationName nvarchar(20) NOT NULL, " & _
                            "ReaderId int NOT NULL, " & _
                            "Antenna int NOT NULL, " & _
                            "ObsType nchar(1) NOT NULL, " & _
                            "ErrorCode int NULL, " & _
                            "Code1 nvarchar(30) NULL, " & _
                            "IdentKey int IDENTITY(1,1) PRIMARY KEY )"
    ''' <summary>
    ''' Shared across instances and keyed by table name: CreateSchema compares the keys with
    ''' existing tables, while CreateTables runs the values.
    ''' </summary>
    Private Shared TableCreateStatements As SortedList(Of String, String)

    Private _DbPath As String
    Private _ConnectionString As String
    Private _SchemaUpgraded As Boolean
    Private _Con As TagObservationStore.TagObservationDatabase
    ''' <summary>
    ''' A manual-reset event stays signaled until reset, so every waiter passes while the count is
    ''' above the limit.
    ''' </summary>
    Private _ReadySignal As Threading.ManualResetEvent
    ''' <summary>
    ''' Set directly only here at zero, with the event already unsignaled; all later changes go
    ''' through ObsCount so the signal stays in step.
    ''' </summary>
    Private _ObsCount As Integer

    Sub New(ByVal baseFolder As String)

        _SchemaUpgraded = False
        _Con = New TagObservationStore.TagObservationDatabase()
        _ReadySignal = New Threading.ManualResetEvent(False)
        _ObsCount = 0

        ' A fresh list is built on each construction, so the Add below cannot meet a duplicate key
        ' left by an earlier instance.
        TableCreateStatements = New SortedList(Of String, String)
        TableCreateStatements.Add("TagObservationLog", cCreateTableQuery)

        _DbPath = IO.Path.Combine(baseFolder, cObsStoreName)
        ' The database path sits between two stored connection-string fragments.
        _ConnectionString = StringTable.ReadPrefixedString(11226) & _DbPath & StringTable.ReadPrefixedString(11251)

    End Sub

    Public ReadOnly Property Count As Integer
        Get
            ' Returns the cached value and does not query the database.
            Return ObsCount
        End Get
    End Property

    Public ReadOnly Property IsComplete As Boolean
        Get
            ' An exact equality test against a stored value, not a threshold.
            Return ObsCount = ResourceBlob.ReadInt32(3920)
        End Get
    End Property

    Public ReadOnly Property DoneHandle As Threading.WaitHandle
        Get
            ' Callers block on this until the stored count passes the limit checked in ObsCount.
            Return _ReadySignal
        End Get
    End Property

    ''' <summary>
    ''' Must run before rows are added, read or removed, because it opens the connection the other
    ''' methods use.
    ''' </summary>
    Public Sub Initialize()

        ' Create store if it doesn't already exist
        If (Not _Con.DatabaseExists(_DbPath)) Then
            ' The return value is ignored; if table creation fails here, CreateSchema below gets
            ' another chance.
            _Con.CreateDatabase(_DbPath, _ConnectionString)
        End If

        ' Open connection to store
        OS.OpenConnection(_Con, _ConnectionString)
        If (_Con.IsOpen) Then
            If (Not _SchemaUpgraded) Then
                ' The flag stays False after a failed schema check, so the next Initialize
                ' retries; Refresh also clears it.
                _SchemaUpgraded = _Con.CreateSchema()
            End If
            ' Loading the real row count through the setter also sets or resets the wait handle.
            ObsCount = _Con.CountRecords()
            Return
        End If
        ' Reached only when the connection did not open; the count falls back to a stored value,
        ' still through the setter.
        ObsCount = ResourceBlob.ReadInt32(3924)

    End Sub

    ''' <summary>
    ''' Reopens the connection and forces the next Initialize to check the tables again.
    ''' </summary>
    Public Sub Refresh()
        OS.OpenConnection(_Con)
        _SchemaUpgraded = False
    End Sub

    Public Sub AddObservation(ByVal obs As TagObservation)
        ' On success the cache is bumped by one; on failure the count is reloaded from the
        ' database instead of guessed.
        If (_Con.InsertObservation(obs)) Then
            ObsCount += 1
        Else
            Log(LogLevel.Error, StringTable.ReadPrefixedString(12284), obs)
            ObsCount = _Con.CountRecords()
        End If
    End Sub

    ''' <summary>
    ''' The key returned here is what RemoveObservation needs to delete the same row.
    ''' </summary>
    Public Function ReadNext(ByRef identKey As Integer, ByRef obs As TagObservation) As Boolean
        Return _Con.ReadObservation(identKey, obs)
    End Function

    Public Sub RemoveObservation(ByVal identKey As Integer)
        ' Mirrors AddObservation: decrement on success, recount from the database on failure.
        If (_Con.DeleteObservation(identKey)) Then
            ObsCount -= 1
        Else
            Log(LogLevel.Error, StringTable.ReadPrefixedString(12416), identKey)
            ObsCount = _Con.CountRecords()
        End If
    End Sub

    Private Property ObsCount As Integer
        Get
            Return _ObsCount
        End Get
        Set(ByVal value As Integer)
            _ObsCount = value
            ' Strictly greater: with a limit of 10, a count of 10 resets the event and a count of
            ' 11 sets it.
            If (_ObsCount > ResourceBlob.ReadInt32(3964)) Then
                _ReadySignal.Set()
            Else
                _ReadySignal.Reset()
            End If
        End Set
    End Property

#Region " Observation Table Row "

    Private NotInheritable Class TagObservationDatabase : Inherits SqlCeConnectionManager

        Public Function DatabaseExists(ByVal dbPath As String) As Boolean
            ' Existence is judged only by the file being present, not by its contents.
            Return OS.FileExists(dbPath)
        End Function

        ''' <summary>
        ''' On an exception this returns False, and names may hold a partly filled list.
        ''' </summary>
        Public Function ReadNames(ByRef names As List(Of String)) As Boolean
            names = Nothing
            Try
                names = RenleTro.Collections.GetStringList
                Using dr As IDataReader = Me.GetTable(StringTable.ReadPrefixedString(8605))
                    Do While dr.Read()
                        names.Add(Sql.UnPack(dr(StringTable.ReadPrefixedString(8702)), "", ResourceBlob.ReadInt32(3980) <> 0))
                    Loop
                End Using
                Return True
            Catch ex As Exception
                Log(LogLevel.Error, StringTable.ReadPrefixedString(13254), ex)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' The filter is escaped before being appended to the query text.
        ''' </summary>
        Public Function ReadNamesWhere(ByVal filter As String, ByRef names As List(Of String)) As Boolean
            names = Nothing
            Try
                names = RenleTro.Collections.GetStringList
                Dim dr As IDataReader = Me.GetTable(StringTable.ReadPrefixedString(8818) & _
                                                    Sql.Escape(filter, ResourceBlob.ReadInt32(4004), ResourceBlob.ReadInt32(4008) <> 0))
                Do While dr.Read()
                    names.Add(Sql.UnPack(dr(StringTable.ReadPrefixedString(8966)), "", ResourceBlob.ReadInt32(4012) <> 0))
                Loop
                Return True
            Catch ex As Exception
                Log(LogLevel.Error, StringTable.ReadPrefixedString(13359), ex)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns False if the connection is closed or table names cannot be read; otherwise it
        ''' creates each missing table and returns False if any creation failed.
        ''' </summary>
        Public Function CreateSchema() As Boolean
            Dim result As Boolean = True
            Dim names As List(Of String) = Nothing
            If (Not Me.IsOpen) Then
                Return False
            End If

            If (Me.ReadNames(names)) Then
                For Each entry As KeyValuePair(Of String, String) In TableCreateStatements
                    ' Tables already present are skipped, so repeated calls change nothing once
                    ' the schema exists.
                    If (Not names.Contains(entry.Key)) Then
                        Log(LogLevel.Debug, StringTable.ReadPrefixedString(13466), entry.Key)
                        Try
                            SqlTx.ExecuteNonQuery(Me, entry.Value)
                            Log(LogLevel.Debug, StringTable.ReadPrefixedString(13561), entry.Key)
                        Catch ex As Exception
                            Log(LogLevel.Error, StringTable.ReadPrefixedString(9232), ex)
                            result = False
                        End Try
                    End If
                Next
            Else
                result = False
            End If

            Return result

        End Function

        ''' <summary>
        ''' Creates the folder if needed, then the empty database file, then tables over a separate
        ''' connection opened and closed here, not the manager's own connection.
        ''' </summary>
        Public Function CreateDatabase(ByVal dbPath As String, ByVal connectionString As String) As Boolean
            Try
                Dim folder As String = IO.Path.GetDirectoryName(dbPath)
                If (Not IO.Directory.Exists(folder)) Then
                    IO.Directory.CreateDirectory(folder)
                End If
                Call New SqlCeEngine(connectionString).CreateDatabase()
                Dim connection As New SqlCeConnection(connectionString)
                connection.Open()
                CreateTables(connection)
                connection.Close()
                Return True
            Catch ex As Exception
                Log(LogLevel.Error, StringTable.ReadPrefixedString(13652), ex)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Each statement has its own Try, so one failed CREATE does not stop the rest.
        ''' </summary>
        Private Function CreateTables(ByVal connection As SqlCeConnection) As Boolean
            Try
                For Each statement As String In TableCreateStatements.Values
                    Try
                        Dim command As SqlCeCommand = connection.CreateCommand()
                        command.CommandText = statement
                        command.ExecuteNonQuery()
                    Catch ex As Exception
                        Log(LogLevel.Error, StringTable.ReadPrefixedString(13779), ex)
                    End Try
                Next
                Return True
            Catch ex As Exception
                Log(LogLevel.Error, StringTable.ReadPrefixedString(13779), ex)
            End Try
            Return False
        End Function

        Public Function CountRecords() As Integer
            Return Me.GetCount(StringTable.ReadPrefixedString(13892))
        End Function

        ''' <summary>
        ''' Text fields pass through Sql.MakeSafe before being formatted into the insert, while
        ''' numbers are inserted with CStr.
        ''' </summary>
        Public Function InsertObservation(ByVal obs As TagObservation) As Boolean
            Dim sqlInsert As String
            Try
                sqlInsert = String.Format(StringTable.ReadPrefixedString(13977), _
                                          SqlStatement.TimeAsDTO(obs.Timestamp, StringTable.ReadPrefixedString(14297), ResourceBlob.ReadInt32(4144) <> 0), _
                                          Sql.MakeSafe(obs.TagId.ToString, ResourceBlob.ReadInt32(4152), ResourceBlob.ReadInt32(4156) <> 0), _
                                          Sql.MakeSafe(obs.StationName, ResourceBlob.ReadInt32(4164), ResourceBlob.ReadInt32(4168) <> 0), _
                                          CStr(obs.ReaderId), _
                                          CStr(obs.Antenna), _
                                          Sql.MakeSafe(obs.Type, ResourceBlob.ReadInt32(4184) <> 0), _
                                          CStr(obs.ErrorCode), _
                                          Sql.MakeSafe(obs.Code1, ResourceBlob.ReadInt32(4196), ResourceBlob.ReadInt32(4200) <> 0))
                ' Success means exactly one row was affected.
                Return (SqlTx.ExecuteNonQuery(Me, sqlInsert) = 1)
            Catch ex As Exception
                Log(LogLevel.Error, StringTable.ReadPrefixedString(14344), ex.Message)
            End Try
            Return False
        End Function

        Public Function ReadObservation(ByRef identKey As Integer, ByRef obs As TagObservation) As Boolean
            ' The function name serves as the result and stays False unless a row is fully read.
            ReadObservation = False
            Try
                Dim dr As SqlCeDataReader = Me.GetTable(StringTable.ReadPrefixedString(14443))
                If (dr IsNot Nothing) Then
                    Try
                        ' Only the first row the query returns is read, and the Finally closes the
                        ' reader whether or not that succeeds.
                        If (dr.Read()) Then
                            identKey = CInt(dr(StringTable.ReadPrefixedString(14729)))
                            obs = New TagObservation
                            ' Null or unreadable columns get defaults: DateTime.MinValue for the
                            ' time, -1 for the numbers and an empty string for text.
                            obs.Timestamp = Sql.ParseSqlDate(dr(StringTable.ReadPrefixedString(6872)), DateTime.MinValue)
                            Dim tagText As String = Sql.UnPack(dr(StringTable.ReadPrefixedString(14746)), Nothing)
                            EPCEncoding.TryParse(tagText, obs.TagId)
                            obs.StationName = Sql.UnPack(dr(StringTable.ReadPrefixedString(14757)), "")
                            obs.ReaderId = Sql.CInt(dr(StringTable.ReadPrefixedString(6983)), -1)
                            obs.Antenna = Sql.CInt(dr(StringTable.ReadPrefixedString(7000)), -1)
                            ' CChar keeps only the first character, which fits the one-character
                            ' ObsType column.
                            obs.Type = CChar(dr(StringTable.ReadPrefixedString(7015)))
                            obs.ErrorCode = Sql.CInt(dr(StringTable.ReadPrefixedString(7030)), -1)
                            obs.Code1 = Sql.UnPack(dr(StringTable.ReadPrefixedString(7049)), "")
                            ReadObservation = True
                        End If
                    Catch ex As Exception
                        Log(LogLevel.Error, StringTable.ReadPrefixedString(14780), ex)
                        ReadObservation = False
                    Finally
                        dr.Close()
                    End Try
                End If
            Catch ex As Exception
                Log(LogLevel.Error, StringTable.ReadPrefixedString(14780), ex)
            End Try
        End Function

        Public Function DeleteObservation(ByVal identKey As Integer) As Boolean
            Try
                ' The key is appended as integer text, so no escaping is needed.
                Dim sqlDelete As String = StringTable.ReadPrefixedString(14883) & CStr(identKey)
                ' Returns True only when exactly one row was removed; zero rows, such as an
                ' already deleted key, returns False.
                Return (SqlTx.ExecuteNonQuery(Me, sqlDelete) = 1)
            Catch ex As Exception
                Log(LogLevel.Warn, StringTable.ReadPrefixedString(14986), ex)
            End Try
            Return False
        End Function

    End Class

#End Region

End Class

End Namespace
