' Stand-in for System.Data.SqlServerCe (SQL Server Compact), which does not exist on Mono.
' SqlCeEngine, SqlCeConnection, SqlCeCommand and SqlCeDataReader as TagObservationStore and
' RenleTro.Data.SqlCeConnectionManager use them, handing the work to SQLite through Mono.Data.Sqlite.
' The .sdf file named by "Data Source=..." is an SQLite database; only what the store sends is
' translated (see SqlCeCommand.ToSqlite).
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeEngine
        Implements IDisposable
        Private ReadOnly mConnectionString As String

        Public Sub New(ByVal ConnectionString As String)
            mConnectionString = ConnectionString
        End Sub

        ''' <summary>Creates the empty database file; like SQL CE, fails if the file exists.</summary>
        Public Sub CreateDatabase()
            Dim DbPath As String = DataSource(mConnectionString)
            ' Throws IOException when the file exists, where SQL CE's CreateDatabase reports it as
            ' a SqlCeException.
            If File.Exists(DbPath) Then Throw New IOException(String.Format("The database file {0} already exists.", DbPath))
            SqliteConnection.CreateFile(DbPath)
        End Sub

        ''' <summary>Holds nothing to release here; SQL CE's engine does.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Shared Function DataSource(ByVal ConnectionString As String) As String
            Dim Builder As New DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
            Dim Value As Object = Nothing
            If Not Builder.TryGetValue("Data Source", Value) Then Throw New ArgumentException("The connection string names no Data Source.", "ConnectionString")
            Return CStr(Value)
        End Function

        ''' <summary>SQLite connection string for the SQL CE one; like SQL CE, opening a missing file fails.</summary>
        Friend Shared Function ToSqlite(ByVal ConnectionString As String) As String
            ' Only Data Source is carried over. Other keywords, such as the Password that SQL CE
            ' applies to the file, are dropped without error.
            Return "Data Source=" & DataSource(ConnectionString) & ";Version=3;FailIfMissing=True"
        End Function
    End Class

    Public Class SqlCeConnection
        Implements IDisposable
        Private ReadOnly mConnection As SqliteConnection

        Public Sub New(ByVal ConnectionString As String)
            mConnection = New SqliteConnection(SqlCeEngine.ToSqlite(ConnectionString))
        End Sub

        Public ReadOnly Property State() As ConnectionState
            Get
                Return mConnection.State
            End Get
        End Property

        Public Sub Open()
            ' Failures here and in the commands surface as Mono.Data.Sqlite exceptions, never as
            ' SqlCeException as in SQL CE.
            mConnection.Open()
        End Sub

        Public Sub Close()
            mConnection.Close()
        End Sub

        Public Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand(mConnection.CreateCommand())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mConnection.Dispose()
        End Sub
    End Class

    Public Class SqlCeCommand
        Implements IDisposable
        Private ReadOnly mCommand As DbCommand

        ''' <summary>
        ''' Friend, so a command comes only from SqlCeConnection.CreateCommand, whereas SQL CE's
        ''' SqlCeCommand also has public constructors.
        ''' </summary>
        Friend Sub New(ByVal Command As DbCommand)
            mCommand = Command
        End Sub

        Public Property CommandText() As String

        Public Function ExecuteNonQuery() As Integer
            ' The text is rewritten on each execute before it goes to SQLite, so SQL CE syntax
            ' that ToSqlite does not match, such as an IDENTITY with another seed or step, reaches
            ' SQLite unchanged.
            mCommand.CommandText = ToSqlite(CommandText)
            Return mCommand.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            mCommand.CommandText = ToSqlite(CommandText)
            Return mCommand.ExecuteScalar()
        End Function

        Public Function ExecuteReader() As SqlCeDataReader
            mCommand.CommandText = ToSqlite(CommandText)
            Return New SqlCeDataReader(mCommand.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mCommand.Dispose()
        End Sub

        ''' <summary>
        ''' SQL CE syntax that SQLite lacks, as the store sends it: an "int IDENTITY(seed, step)
        ''' PRIMARY KEY" column becomes SQLite's counting key (seed and step 1, as sent), and the
        ''' information_schema.Tables view becomes the user tables of sqlite_master.
        ''' </summary>
        Friend Shared Function ToSqlite(ByVal Sql As String) As String
            If Sql Is Nothing Then Return Nothing
            Sql = Regex.Replace(Sql, "\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
            Return Regex.Replace(Sql, "\binformation_schema\.Tables\b", _
                "(SELECT name AS TABLE_NAME, 'TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite\_%' ESCAPE '\')", _
                RegexOptions.IgnoreCase)
        End Function
    End Class

    ''' <summary>Reads the rows of a query; every member hands on to the SQLite reader.</summary>
    Public Class SqlCeDataReader
        Inherits DbDataReader
        Private ReadOnly mReader As DbDataReader

        Friend Sub New(ByVal Reader As DbDataReader)
            mReader = Reader
        End Sub

        Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return mReader(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return mReader(name)
            End Get
        End Property

        Public Overrides ReadOnly Property Depth() As Integer
            Get
                Return mReader.Depth
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount() As Integer
            Get
                Return mReader.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows() As Boolean
            Get
                Return mReader.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed() As Boolean
            Get
                Return mReader.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected() As Integer
            Get
                Return mReader.RecordsAffected
            End Get
        End Property

        Public Overrides Sub Close()
            mReader.Close()
        End Sub

        Public Overrides Function Read() As Boolean
            Return mReader.Read()
        End Function

        Public Overrides Function NextResult() As Boolean
            Return mReader.NextResult()
        End Function

        Public Overrides Function GetSchemaTable() As DataTable
            Return mReader.GetSchemaTable()
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return mReader.GetEnumerator()
        End Function

        Public Overrides Function GetName(ByVal ordinal As Integer) As String
            Return mReader.GetName(ordinal)
        End Function

        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            Return mReader.GetOrdinal(name)
        End Function

        Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
            Return mReader.GetDataTypeName(ordinal)
        End Function

        Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
            Return mReader.GetFieldType(ordinal)
        End Function

        Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
            Return mReader.GetValue(ordinal)
        End Function

        Public Overrides Function GetValues(ByVal values() As Object) As Integer
            Return mReader.GetValues(values)
        End Function

        Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Return mReader.IsDBNull(ordinal)
        End Function

        Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Return mReader.GetBoolean(ordinal)
        End Function

        Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
            Return mReader.GetByte(ordinal)
        End Function

        Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return mReader.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
            Return mReader.GetChar(ordinal)
        End Function

        Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return mReader.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
            Return mReader.GetDateTime(ordinal)
        End Function

        Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
            Return mReader.GetDecimal(ordinal)
        End Function

        Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
            Return mReader.GetDouble(ordinal)
        End Function

        Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
            Return mReader.GetFloat(ordinal)
        End Function

        Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
            Return mReader.GetGuid(ordinal)
        End Function

        Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
            Return mReader.GetInt16(ordinal)
        End Function

        Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
            Return mReader.GetInt32(ordinal)
        End Function

        Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
            Return mReader.GetInt64(ordinal)
        End Function

        Public Overrides Function GetString(ByVal ordinal As Integer) As String
            Return mReader.GetString(ordinal)
        End Function
    End Class

End Namespace
