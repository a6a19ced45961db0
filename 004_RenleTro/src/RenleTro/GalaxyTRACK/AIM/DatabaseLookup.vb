Option Explicit On
Option Strict On

Imports System.IO
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports RenleTro.RFID.EPCglobal
Imports RenleTro

Namespace RenleTro.GalaxyTRACK.AIM

''' <summary>
''' Keeps a SQL Server Compact file (HostCache.sdf) holding copies of the host tables listed in
''' Tables, and answers lookups from the host first, then from that file. The file is deleted and
''' rebuilt whenever the version marker beside it does not read exactly LocalDbVer.
''' </summary>
Public Class DatabaseLookup

    ''' <summary>
    ''' Pairs a table name with the DDL for the local copy and the SELECT run against the host.
    ''' TableName is also the key under which the entry is stored in Tables.
    ''' </summary>
    Public Class SQLTableInfo
        Public TableName As String

        ''' <summary> SQL statement that can be used to create this table in a local database </summary>
        Public CreateStatement As String

        ''' <summary> SQL statement that can be used to select data from the table in the Host DB and 
        ''' insert it into a local database </summary>
        Public SelectStatement As String

        Public Sub New()

        End Sub

        Public Sub New(ByVal TableName As String, ByVal SQLCreate As String, ByVal SQLSelect As String)
            Me.TableName = TableName
            CreateStatement = SQLCreate
            SelectStatement = SQLSelect
        End Sub
    End Class

    ''' <summary>
    ''' Shared across all instances but replaced by every constructor call. Keys must equal the
    ''' table names as the local schema reports them, because CreateLocalDatabase checks them with
    ''' the case-sensitive List.Contains. SortedList enumerates in key order, so tables are created
    ''' and copied as Colors, PartDetail, ProcessCodes.
    ''' </summary>
    Private Shared Tables As SortedList(Of String, SQLTableInfo)
    Const CreationSQL_Colors As String = "CREATE TABLE Colors ( " & _
                                         "[ColorCode] [int] PRIMARY KEY NOT NULL, " & _
                                         "[ColorDesc] [nvarchar](20) NOT NULL, " & _
                                         "[ColorShortDesc] [nvarchar](6) NOT NULL )"
    ''' <summary>
    ''' Used both for the copy and by GetColorsListFromDb against either database. The reader there
    ''' takes columns by ordinal 0 to 2 in this order.
    ''' </summary>
    Const SelectSQL_Color As String = "SELECT [ColorCode], [ColorDesc], [ColorShortDesc] FROM [Colors]"

    Const CreationSQL_ProcessCodes As String = "CREATE TABLE ProcessCodes ( " & _
                                               "[ProcessCode] [int] PRIMARY KEY NOT NULL, " & _
                                               "[ProcessDesc] [nvarchar](500) NULL, " & _
                                               "[ProcessDescShort] [nvarchar](50) NULL)"
    Const SelectSQL_ProcessCodes As String = "SELECT [ProcessCode], " & _
                                             "[ProcessDesc], " & _
                                             "[ProcessDescShort] " & _
                                             "FROM [ProcessCodes]"

    ''' <summary>
    ''' ToPart is the local primary key, so a ToPart lookup finds at most one local row. FromPart is
    ''' not unique, which is why the FromPart lookup returns a list. The lookups use "select *" and
    ''' read by ordinal 0 to 7, so the host table and this statement must keep this column order.
    ''' </summary>
    Const CreationSQL_PartDetail As String = "CREATE TABLE PartDetail ( " & _
                                             "[Timestamp] [datetime] NULL, " & _
                                             "[FromPart] [int] NOT NULL, " & _
                                             "[ToPart] [int] PRIMARY KEY NOT NULL, " & _
                                             "[Description] [nvarchar](50) NULL, " & _
                                             "[Image] [image] NULL, " & _
                                             "[ProcessCode] [int] NULL, " & _
                                             "[ColorCode] [int] NULL, " & _
                                             "[Status] [int] NULL )"
    Const SelectSQL_PartDetail As String = "SELECT  [Timestamp], " & _
                                           "[FromPart], " & _
                                           "[ToPart], " & _
                                           "[Description], " & _
                                           "[Image], " & _
                                           "[ProcessCode], " & _
                                           "[ColorCode], " & _
                                           "[Status] " & _
                                           "FROM [PartDetail]"

    ''' <summary>
    ''' Compared as an exact string with the first line of the version marker file. Change this
    ''' whenever any CreationSQL_ constant changes: CreateLocalDatabase only adds missing tables and
    ''' never alters existing ones, so only a version mismatch makes an old table pick up a new
    ''' schema.
    ''' </summary>
    Const LocalDbVer As String = "1.1"


    Const LocalDatabasePath_Entry As String = "DBVersionHostCache"

    Const LocalDatabaseName As String = "HostCache.sdf"
    Private HostSqlConnectionString As String
    Private LocalDatabaseExists As Boolean
    Private LocalDatabaseVersionFile As String
    Private LocalDatabaseFilename As String
    Private LocalDatabaseFullConnectionString As String


    'timestamp from the local modified table array
    Private HostTableCheckTimestamp As DateTime


    ''' <summary>
    ''' Order matters. Tables and the paths must be set before VerifyLocalDatabaseVersion, which may
    ''' rebuild the file from them.
    ''' </summary>
    Sub New(ByVal HostSqlConnectionString As String, ByVal LocalDbPath As String)

        LocalDatabaseExists = False

        HostTableCheckTimestamp = DateTime.MinValue

        Tables = New SortedList(Of String, SQLTableInfo)
        Tables.Add("Colors", New SQLTableInfo("Colors", CreationSQL_Colors, SelectSQL_Color))
        Tables.Add("ProcessCodes", New SQLTableInfo("ProcessCodes", CreationSQL_ProcessCodes, SelectSQL_ProcessCodes))
        Tables.Add("PartDetail", New SQLTableInfo("PartDetail", CreationSQL_PartDetail, SelectSQL_PartDetail))

        ' Limits how long each host connect attempt waits before a lookup gives up on the host and
        ' falls back to the local copy.
        Me.HostSqlConnectionString = SetConnectionTimeout(HostSqlConnectionString, 5)
        Me.LocalDatabaseFilename = IO.Path.Combine(LocalDbPath, LocalDatabaseName)
        ' The version marker file sits in the same folder as the .sdf.
        Me.LocalDatabaseVersionFile = IO.Path.Combine(LocalDbPath, LocalDatabasePath_Entry)

        Me.LocalDatabaseFullConnectionString = "Data Source=" & Me.LocalDatabaseFilename & ";"

        VerifyLocalDatabaseVersion()

        ' Covers the case where the marker is current but the .sdf was removed.
        If Not File.Exists(Me.LocalDatabaseFilename) Then
            CreateLocalHostDatabaseCopy(Me.LocalDatabaseFilename, Me.LocalDatabaseFullConnectionString)
        End If

    End Sub

    ''' <summary>
    ''' Runs before the constructor's File.Exists check, so a rebuild here leaves that check nothing
    ''' to do. The folder is created first so the marker, the backup and the new .sdf can be
    ''' written. Example: the marker reads "1.0", so HostCache.sdf is copied to HostCache_1.0.bak
    ''' (replacing any earlier backup of that version), deleted, and recreated with empty tables.
    ''' </summary>
    Private Sub VerifyLocalDatabaseVersion()
        Dim bRemoveLocal As Boolean = False
        Dim UpdateDate As String = ""
        Dim DbPath As String = System.IO.Path.GetDirectoryName(Me.LocalDatabaseFilename)
        If Not Directory.Exists(DbPath) Then
            Directory.CreateDirectory(DbPath)
        End If

        If File.Exists(Me.LocalDatabaseVersionFile) Then
            Using Fs As StreamReader = File.OpenText(LocalDatabaseVersionFile)
                UpdateDate = Fs.ReadLine
                ' Only the first line counts. An empty marker file makes ReadLine return Nothing,
                ' which VB compares as an empty string, so that also forces a rebuild.
                If UpdateDate <> LocalDbVer Then
                    bRemoveLocal = True
                End If
            End Using
        Else
            ' A missing marker is reported as version "0.0". A first run therefore always
            ' rebuilds, and an .sdf left without a marker is backed up as HostCache_0.0.bak.
            UpdateDate = "0.0"
            bRemoveLocal = True
        End If
        If bRemoveLocal Then
            Dim msg As String = "Local database [{0}] is missing or out of date (previous update date: [{1}]). Recreating from host database [{2}]"
            Dim args(2) As Object
            args(0) = LocalDatabaseName
            args(1) = UpdateDate
            args(2) = LocalDbVer
            Logger.LogEvent(Logger.LogLevel.alert, msg, args)
            Dim BackupFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(Me.LocalDatabaseVersionFile), String.Format("HostCache_{0}.bak", UpdateDate))
            If File.Exists(Me.LocalDatabaseFilename) Then
                File.Copy(Me.LocalDatabaseFilename, BackupFile, True)
            End If
            ' File.Delete does not throw when the file is absent, so this is safe on a first run.
            File.Delete(Me.LocalDatabaseFilename)
            ' The marker is written before the database is recreated. A later start then treats
            ' the cache as current even if creation here failed, and only the constructor's
            ' missing-file check would try again.
            WriteLocalDatabaseVersion()
            CreateLocalHostDatabaseCopy(Me.LocalDatabaseFilename, Me.LocalDatabaseFullConnectionString)
            Dim DoneMsg As String = "Local database recreated. Version [{0}] replaced by [{1}]"
            Dim DoneArgs(1) As Object
            DoneArgs(0) = UpdateDate
            DoneArgs(1) = LocalDbVer
            Logger.LogEvent(Logger.LogLevel.alert, DoneMsg, DoneArgs)
        End If


    End Sub

    ''' <summary>
    ''' Overwrites the marker (append is False) so it holds only LocalDbVer as its single line.
    ''' </summary>
    Private Sub WriteLocalDatabaseVersion()
        Using Fs As New StreamWriter(Me.LocalDatabaseVersionFile, False, System.Text.Encoding.UTF8)
            Fs.WriteLine(LocalDbVer)
        End Using
    End Sub


#Region "Master  data tables"

    ''' <summary>
    ''' Copies every table in Tables from the host into the local file. The result is the AND of the
    ''' per-table results, and one failed table does not stop the others. The local file is created
    ''' first if it has been deleted since construction.
    ''' </summary>
    Public Function CopyHostTable() As Boolean
        'This is a boolean AND of all table updates in the loop below being successful
        Dim RetVal As Boolean = True
        If Not File.Exists(LocalDatabaseFilename) Then
            CreateLocalHostDatabaseCopy(Me.LocalDatabaseFilename, Me.LocalDatabaseFullConnectionString)
        End If

        Try
            Dim HostDB As SqlClient.SqlConnection = ConnectToSQLServer(HostSqlConnectionString)
            Dim LocalDB As SqlServerCe.SqlCeConnection = ConnectToSQLServerCe(Me.LocalDatabaseFullConnectionString)

            ' LocalDatabaseExists is False until a create in this instance has succeeded.
            ' CreateLocalDatabase then adds any table missing from the file, for example one
            ' dropped by hand.
            If Not LocalDatabaseExists Then
                CreateLocalDatabase()
            End If

            Dim CopyTimer As DateTime = DateTime.Now

            For Each TableInfo As SQLTableInfo In Tables.Values

                Dim Timer As DateTime = DateTime.Now
                Dim Success As Boolean = CopyTableBetweenDatabases(HostDB, TableInfo.SelectStatement, LocalDB, TableInfo.TableName, Level:=-1, MinimumColumns:=0)
                Dim Length As TimeSpan = (DateTime.Now() - Timer)
                Logger.LogMessage(Logger.LogLevel.info, "Synchronized table [{0}] - Success:{1} - Duration:{2}", TableInfo.TableName, If(Success, "True", "False"), Length)

                If Not Success Then
                    Logger.LogMessage(Logger.LogLevel.alert, "Failed to synchronize table [{0}]", TableInfo.TableName)
                    RetVal = False
                Else
                    'Mark the timestamp for when the final table copy was successful.
                    HostTableCheckTimestamp = DateTime.Now
                    RetVal = RetVal And True
                End If
            Next
            Dim CopyDuration As TimeSpan = (DateTime.Now - CopyTimer)
            Logger.LogMessage(Logger.LogLevel.alert, "Total synchronization completed in {0}", CopyDuration)
            Return RetVal
        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Failed to synchronize local database.", ex)
            'Return the value of retval because table updates could have been successful 
            Return RetVal
        End Try
    End Function

#End Region
#Region "Host Data Retrieval Functions"

    ''' <summary>Gets the list of records for hook RFID reads from the database.</summary>
    ''' <returns>True if the records were retrieved.</returns>
    Public Function GetHookRecords(ByVal StartTime As System.DateTime, ByVal EndTime As System.DateTime, ByRef HookRecs As Generic.List(Of HookRecord)) As Boolean
        ' Host only: hook reads are not among the cached tables, so there is no local fallback. If
        ' connecting throws before the query runs, HookRecs keeps whatever the caller passed in.
        Try
            Dim HostDB As SqlClient.SqlConnection = ConnectToSQLServer(HostSqlConnectionString)
            If GetHookRecordsFromDb(HostDB, StartTime, EndTime, HookRecs) Then
                Return True
            End If

        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Unknow error trying to access Host Cache database", ex)
        End Try
        Return False
    End Function
    ''' <summary> Retrieves and returns a list of part detail records from the database</summary>
    ''' <param name="FromPart">EPC data that will be used as part of a where clause in the SQL Statement.</param>
    ''' <param name="PartDetails">The list of partdETAIL records where thre retrieved record(s) will 
    ''' be stored</param>
    ''' <param name="RetrievedFromHost">If the records were retrieved from the host, then True.
    ''' If the records were retrieved from a local copy, then false</param>
    ''' <param name="LocalCopyTimestamp">If the records were retrieved from a local copy, then the date
    ''' that the local copy was made.</param>
    ''' <returns>True if the data is valid</returns>
    Public Function GetPartDetailRecordsByFromPart(ByVal FromPart As String,
                                  ByRef PartDetails As Generic.List(Of PartDetailRecord),
                                  ByRef RetrievedFromHost As Boolean,
                                  ByRef LocalCopyTimestamp As DateTime) As Boolean

        Try
            'Try the host database first. If there's no response (connection timeout or something equally bad)
            'then try the local copy

            Dim HostDB As SqlConnection = ConnectToSQLServer(HostSqlConnectionString)
            ' The host query returns True even when no rows match. A FromPart missing on the host
            ' gives an empty list and does not fall back to the local copy. Only an exception
            ' inside the query falls back.
            If GetPartDetailRecordsByFromPartFromDb(HostDB, FromPart, PartDetails) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True 'Stop here if the host database call succeeded.
            Else
                Dim LocalDB As SqlServerCe.SqlCeConnection = ConnectToSQLServerCe(LocalDatabaseFullConnectionString)

                If GetPartDetailRecordsByFromPartFromDb(LocalDB, FromPart, PartDetails) Then
                    RetrievedFromHost = False
                    LocalCopyTimestamp = Me.HostTableCheckTimestamp
                    Return True
                End If
            End If
        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Unknow error trying to access Host Cache database", ex)
        End Try

        ' Nothing for a DateTime is DateTime.MinValue. RetrievedFromHost is left unchanged on
        ' failure, so callers must check the return value before using it.
        LocalCopyTimestamp = Nothing
        Return False
    End Function

    ''' <summary> Retrieves and returns a part detail record from the database</summary>
    ''' <param name="ToPart">EPC data that will be used as part of a where clause in the SQL Statement.</param>
    ''' <param name="PartDetailRec">The partdETAIL records where thre retrieved record(s) will 
    ''' be stored</param>
    ''' <param name="RetrievedFromHost">If the records were retrieved from the host, then True.
    ''' If the records were retrieved from a local copy, then false</param>
    ''' <param name="LocalCopyTimestamp">If the records were retrieved from a local copy, then the date
    ''' that the local copy was made.</param>
    ''' <returns>True if the data is valid</returns>
    Public Function GetPartDetailRecordByToPart(ByVal ToPart As String,
                                  ByRef PartDetailRec As PartDetailRecord,
                                  ByRef RetrievedFromHost As Boolean,
                                  ByRef LocalCopyTimestamp As DateTime) As Boolean

        Try
            'Try the host database first. If there's no response (connection timeout or something equally bad)
            'then try the local copy

            Dim HostDB As SqlConnection = ConnectToSQLServer(HostSqlConnectionString)
            ' A ToPart that matches no host row returns False and falls back to the local copy.
            ' The local copy may still hold a row the host no longer has.
            If GetPartDetailRecordByToPartFromDb(HostDB, ToPart, PartDetailRec) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True 'Stop here if the host database call succeeded.
            Else
                Dim LocalDB As SqlServerCe.SqlCeConnection = ConnectToSQLServerCe(LocalDatabaseFullConnectionString)

                If GetPartDetailRecordByToPartFromDb(LocalDB, ToPart, PartDetailRec) Then
                    RetrievedFromHost = False
                    LocalCopyTimestamp = Me.HostTableCheckTimestamp
                    Return True
                End If
            End If
        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Unknow error trying to access Host Cache database", ex)
        End Try

        LocalCopyTimestamp = Nothing
        Return False
    End Function


    Public Function GetColorsList(ByRef ColorsList As List(Of ColorsRecord),
                                   ByRef RetrievedFromHost As Boolean,
                                   ByRef LocalCopyTimestamp As DateTime) As Boolean
        Try
            'Try the host database first. If there's no response (connection timeout or something equally bad)
            'then try the local copy

            Dim HostDB As SqlConnection = ConnectToSQLServer(HostSqlConnectionString)
            If GetColorsListFromDb(HostDB, ColorsList) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True 'Stop here if the host database call succeeded.
            Else
                Dim LocalDB As SqlServerCe.SqlCeConnection = ConnectToSQLServerCe(LocalDatabaseFullConnectionString)

                If GetColorsListFromDb(LocalDB, ColorsList) Then
                    RetrievedFromHost = False
                    LocalCopyTimestamp = Me.HostTableCheckTimestamp
                    Return True
                End If
            End If
        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Unknow error trying to access Host Cache database", ex)
        End Try

        LocalCopyTimestamp = Nothing
        Return False
    End Function

    Public Function GetProcessCodeList(ByRef ProcessCodeList As List(Of ProcessCodesRecord),
                               ByRef RetrievedFromHost As Boolean,
                               ByRef LocalCopyTimestamp As DateTime) As Boolean
        Try
            'Try the host database first. If there's no response (connection timeout or something equally bad)
            'then try the local copy

            Dim HostDB As SqlConnection = ConnectToSQLServer(HostSqlConnectionString)
            If GetProcessCodeListFromDb(HostDB, ProcessCodeList) Then
                RetrievedFromHost = True
                LocalCopyTimestamp = DateTime.Now
                Return True 'Stop here if the host database call succeeded.
            Else
                Dim LocalDB As SqlServerCe.SqlCeConnection = ConnectToSQLServerCe(LocalDatabaseFullConnectionString)

                If GetProcessCodeListFromDb(LocalDB, ProcessCodeList) Then
                    RetrievedFromHost = False
                    LocalCopyTimestamp = Me.HostTableCheckTimestamp
                    Return True
                End If
            End If
        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Unknow error trying to access Host Cache database", ex)
        End Try

        LocalCopyTimestamp = Nothing
        Return False
    End Function

#End Region
#Region "Private Functions"

#Region "Host Data Retrieval Functions"
    ''' <summary> Retrieves and sets a list of Hook records from either the host data 
    ''' or the local cache</summary>
    ''' <param name="Connection">The IDbConnection that must be translated to either a 
    ''' SqlConnection or SQLServerCe connection because those SQL calls are doing the work 
    ''' of making the read.
    ''' </param>
    ''' <param name="StartTime">The beginning time for the search criteria</param>
    ''' <param name="EndTime">The ending time for the search criteria</param>
    Private Function GetHookRecordsFromDb(ByVal Connection As System.Data.IDbConnection, ByVal StartTime As System.DateTime, ByVal EndTime As System.DateTime, ByRef HookRecs As Generic.List(Of HookRecord)) As Boolean

        Dim TruncateFlag As Boolean = True
        Dim CloseFlag As Boolean = False

        ' Reset before the query, so on failure the caller gets an empty list, never stale
        ' entries.
        HookRecs = New Generic.List(Of HookRecord)
        Try

            'Construct our SQL Query
            If Connection.State = ConnectionState.Closed Then
                CloseFlag = True
                Connection.Open()
            End If

            Dim Cmd As IDbCommand = Connection.CreateCommand
            Cmd.CommandText = "getHookRecords"
            Cmd.CommandType = CommandType.StoredProcedure

            If TypeOf Connection Is SqlServerCe.SqlCeConnection Then
                Cmd.Parameters.Add(CreateSqlCeParameter("@DateFrom", StartTime, True))
                Cmd.Parameters.Add(CreateSqlCeParameter("@DateTo", EndTime, True))
            Else
                Cmd.Parameters.Add(CreateSqlParameter("@DateFrom", StartTime, True))
                Cmd.Parameters.Add(CreateSqlParameter("@DateTo", EndTime, True))
            End If

            'Execute the SQL Query
            Using reader As IDataReader = Cmd.ExecuteReader
                'Read and postprocess the Data from the Host DB
                While reader.Read

                    Dim HookRec = New HookRecord

                    With HookRec
                        ' Each column goes through ToString first, so a DBNull column arrives as
                        ' an empty string.
                        .RecordId = ConvertToInt32(reader(0).ToString(), -1)
                        .Timestamp = ConvertToDateTime(reader(1).ToString(), Nothing)

                        .EPCData = ConvertToString(reader(2).ToString(), Nothing, TruncateFlag)
                        .TagPlantCode = ConvertToInt32(reader(3).ToString(), -1)
                        .TagPaintLine = ConvertToInt32(reader(4).ToString(), -1)
                        .TagHookNumber = ConvertToInt32(reader(5).ToString(), -1)
                        .ReaderId = ConvertToInt32(reader(6).ToString(), -1)
                        .Antenna = ConvertToInt32(reader(7).ToString(), -1)

                        .ObsType = ConvertToChar(reader(8).ToString(), ControlChars.NullChar)
                        .ErrorCode = ConvertToInt32(reader(9).ToString(), -1)


                        .Code1 = ConvertToString(reader(10).ToString(), Nothing, TruncateFlag)
                    End With

                    HookRecs.Add(HookRec)
                End While


                Return True
            End Using

        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Unknown exception when trying to read from Host database.", ex)
        Finally
            If CloseFlag Then
                Connection.Close()
            End If
        End Try
        Return False
    End Function

    ''' <summary> Retrieves and sets the data in a list of part detail record from either the  
    ''' host data or the local cache </summary>
    ''' <param name="Connection">The IDbConnection that must be translated to either a 
    ''' SqlConnection or SQLServerCe connection because those SQL calls are doing the work 
    ''' of making the read.
    ''' </param>
    ''' <param name="FromPart">Look-up key value for Query</param>
    ''' <param name="PartDetails">List of PartDetail records retrieved</param>
    ''' <returns>True if the records were retrieved without exception condition</returns>
    Private Function GetPartDetailRecordsByFromPartFromDb(ByVal Connection As System.Data.IDbConnection, ByVal FromPart As String, ByRef PartDetails As Generic.List(Of PartDetailRecord)) As Boolean

        Dim TruncateFlag As Boolean = True
        Dim CloseFlag As Boolean = False

        PartDetails = New Generic.List(Of PartDetailRecord)
        Try
            'Construct our SQL Query

            If Connection.State = ConnectionState.Closed Then
                CloseFlag = True
                Connection.Open()
            End If

            Dim Cmd As IDbCommand = Connection.CreateCommand

            Cmd.CommandText = "select * from [PartDetail] where [FromPart] = @FromPart"

            If TypeOf Connection Is SqlServerCe.SqlCeConnection Then
                Cmd.Parameters.Add(CreateSqlCeParameter("@FromPart", FromPart))
            Else
                Cmd.Parameters.Add(CreateSqlParameter("@FromPart", FromPart))
            End If

            'Execute the SQL Query
            Using reader As IDataReader = Cmd.ExecuteReader

                'Read and postprocess the Data from the Host DB
                While reader.Read

                    Dim PartData = New PartDetailRecord

                    With PartData
                        .Timestamp = ConvertToDateTime(reader(0).ToString(), Nothing)
                        .FromPart = ConvertToString(reader(1).ToString(), Nothing, TruncateFlag)
                        .ToPart = ConvertToString(reader(2).ToString(), Nothing, TruncateFlag)
                        .Description = ConvertToString(reader(3).ToString(), Nothing, TruncateFlag)
                        ' Tested against DBNull before the cast, because casting DBNull to Byte()
                        ' throws InvalidCastException.
                        If Not reader(4) Is DBNull.Value Then
                            .Image = CType(reader(4), Byte())
                        Else
                            .Image = Nothing
                        End If
                        ' A NULL or unreadable ProcessCode or ColorCode falls to the default named
                        ' here, not to -1 as in the hook reads. Status falls to 0.
                        .ProcessCode = ConvertToInt32(reader(5).ToString(), DefaultValues.DefaultColorProcessCode)
                        .ColorCode = ConvertToInt32(reader(6).ToString(), DefaultValues.DefaultColorCode)
                        .Status = ConvertToInt32(reader(7).ToString(), 0)

                    End With

                    PartDetails.Add(PartData)
                End While
                Return True
            End Using


        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Unknown exception when trying to read from Host database.", ex)
        Finally
            If CloseFlag Then
                Connection.Close()
            End If
        End Try
        Return False
    End Function

    ''' <summary> Retrieves and returns a part detail record from the database</summary>
    ''' <param name="Connection">The IDbConnection that must be translated to either a 
    ''' SqlConnection or SQLServerCe connection because those SQL calls are doing the work 
    ''' of making the read.
    ''' </param>
    ''' <param name="ToPart">Look-up key value for Query</param>
    ''' <param name="PartDetailRec">The partdETAIL record where the retrieved data will 
    ''' be stored</param>
    ''' <returns>True if the record was retrieved without exception condition</returns>
    Private Function GetPartDetailRecordByToPartFromDb(ByVal Connection As System.Data.IDbConnection, ByVal ToPart As String, ByRef PartDetailRec As PartDetailRecord) As Boolean

        Dim TruncateFlag As Boolean = True
        Dim CloseFlag As Boolean = False

        PartDetailRec = Nothing
        Try
            'Construct our SQL Query

            If Connection.State = ConnectionState.Closed Then
                CloseFlag = True
                Connection.Open()
            End If

            Dim Cmd As IDbCommand = Connection.CreateCommand

            Cmd.CommandText = "select * from [PartDetail] where [ToPart] = @ToPart"

            If TypeOf Connection Is SqlServerCe.SqlCeConnection Then
                Cmd.Parameters.Add(CreateSqlCeParameter("@ToPart", ToPart))
            Else
                Cmd.Parameters.Add(CreateSqlParameter("@ToPart", ToPart))
            End If

            'Execute the SQL Query
            Using reader As IDataReader = Cmd.ExecuteReader

                'Read and postprocess the Data from the Host DB
                If reader.Read Then


                    PartDetailRec = New PartDetailRecord

                    With PartDetailRec
                        .Timestamp = ConvertToDateTime(reader(0).ToString(), Nothing)
                        .FromPart = ConvertToString(reader(1).ToString(), Nothing, TruncateFlag)
                        .ToPart = ConvertToString(reader(2).ToString(), Nothing, TruncateFlag)
                        .Description = ConvertToString(reader(3).ToString(), Nothing, TruncateFlag)
                        If Not reader(4) Is DBNull.Value Then
                            .Image = CType(reader(4), Byte())
                        Else
                            .Image = Nothing
                        End If
                        .ProcessCode = ConvertToInt32(reader(5).ToString(), DefaultValues.DefaultColorProcessCode)
                        .ColorCode = ConvertToInt32(reader(6).ToString(), DefaultValues.DefaultColorCode)
                        .Status = ConvertToInt32(reader(7).ToString(), 0)
                    End With

                    Return True
                End If
            End Using


        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Unknown exception when trying to read from Host database.", ex)
        Finally
            If CloseFlag Then
                Connection.Close()
            End If
        End Try
        Return False
    End Function


    Private Function GetColorsListFromDb(ByVal Connection As IDbConnection, ByRef ColorsList As List(Of ColorsRecord)) As Boolean

        Dim TruncateFlag As Boolean = True
        Dim CloseFlag As Boolean = False

        ColorsList = New List(Of ColorsRecord)
        Try
            'Construct our SQL Query

            If Connection.State = ConnectionState.Closed Then
                CloseFlag = True
                Connection.Open()
            End If

            Dim Cmd As IDbCommand = Connection.CreateCommand

            Cmd.CommandText = SelectSQL_Color

            'Execute the SQL Query
            Using reader As IDataReader = Cmd.ExecuteReader

                'Read and postprocess the Data from the Host DB
                While reader.Read

                    Dim ThisColor As New ColorsRecord

                    ThisColor.ColorCode = ConvertToInt32(reader(0).ToString(), DefaultValues.DefaultColor)
                    ThisColor.ColorDesc = ConvertToString(reader(1).ToString(), DefaultValues.DefaultColorDesc, TruncateFlag)
                    ThisColor.ColorShortDesc = ConvertToString(reader(2).ToString(), DefaultValues.DefaultColorDescShort, TruncateFlag)

                    ColorsList.Add(ThisColor)
                End While
            End Using

            Return True

        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Unknow error trying to access Host Cache database", ex)
        Finally
            If CloseFlag Then
                Connection.Close()
            End If
        End Try

        Return False

    End Function


    Private Function GetProcessCodeListFromDb(ByVal Connection As System.Data.IDbConnection, ByRef ProcessCodeList As List(Of ProcessCodesRecord)) As Boolean

        Dim TruncateFlag As Boolean = True
        Dim CloseFlag As Boolean = False

        ProcessCodeList = New List(Of ProcessCodesRecord)
        Try
            'Construct our SQL Query

            If Connection.State = ConnectionState.Closed Then
                CloseFlag = True
                Connection.Open()
            End If

            Dim Cmd As IDbCommand = Connection.CreateCommand
            Cmd.CommandText = SelectSQL_ProcessCodes

            'Execute the SQL Query
            Using reader As IDataReader = Cmd.ExecuteReader

                'Read and postprocess the Data from the Host DB
                While reader.Read

                    Dim ProcessCodeRec As New ProcessCodesRecord

                    With ProcessCodeRec
                        .ProcessCode = ConvertToInt32(reader(0).ToString(), DefaultValues.DefaultColorProcessCode)
                        .ProcessDesc = ConvertToString(reader(1).ToString(), DefaultValues.DefaultColorProcessDesc, TruncateFlag)
                        .ProcessShortDesc = ConvertToString(reader(2).ToString(), DefaultValues.DefaultColorProcessDescShort, TruncateFlag)
                    End With

                    ProcessCodeList.Add(ProcessCodeRec)
                End While
            End Using

            Return True

        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Unknow error trying to access Host Cache database", ex)
        Finally
            If CloseFlag Then
                Connection.Close()
            End If
        End Try

        Return False
    End Function
#End Region


    Public Function GetTableNames(ByVal Connection As IDbConnection, ByRef TableNames As Generic.List(Of String)) As Boolean
        TableNames = Nothing
        Dim CloseFlag As Boolean = False
        Try
            If Connection.State = ConnectionState.Closed Then
                CloseFlag = True
                Connection.Open()
            End If

            TableNames = New Generic.List(Of String)

            Dim Cmd As IDbCommand = Connection.CreateCommand
            ' information_schema.tables is answered by both SQL Server and SQL Server Compact, so
            ' this works on either connection. An empty database returns True with an empty list.
            Cmd.CommandText = "SELECT TABLE_NAME FROM information_schema.tables"
            Using Reader As IDataReader = Cmd.ExecuteReader
                While Reader.Read
                    TableNames.Add(ConvertToString(Reader(0).ToString, "", True))
                End While
            End Using

            Return True
        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Exception translating table names from host DB to local cache.", ex)
        Finally
            If CloseFlag Then
                Connection.Close()
            End If
        End Try
        Return False
    End Function

    Public Function GetColumnNames(ByVal Connection As IDbConnection, ByVal TableName As String, ByRef ColumNames As Generic.List(Of String)) As Boolean
        ColumNames = Nothing

        Dim CloseFlag As Boolean = False
        Try
            If Connection.State = ConnectionState.Closed Then
                CloseFlag = True
                Connection.Open()
            End If

            ColumNames = New Generic.List(Of String)

            Dim Cmd As IDbCommand = Connection.CreateCommand
            Cmd.CommandText = "SELECT COLUMN_NAME FROM information_schema.columns WHERE TABLE_NAME = @TableName"
            Dim TableNameParam As IDbDataParameter = Cmd.CreateParameter()
            TableNameParam.ParameterName = "@TableName"
            ' A Nothing table name is sent as DBNull. That matches no rows, so the call returns
            ' True with an empty list.
            TableNameParam.Value = If(CObj(TableName), DBNull.Value)
            Cmd.Parameters.Add(TableNameParam)
            Dim Reader As IDataReader = Cmd.ExecuteReader
            While Reader.Read
                ColumNames.Add(ConvertToString(Reader(0).ToString, "", True))
            End While

            Return True
        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Exception translating column names for table [{0}] from host DB to local cache.", ex)
        Finally
            If CloseFlag Then
                Connection.Close()
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets LocalDatabaseExists first and clears it only when a CREATE fails. Tables already
    ''' present are kept as they are, even when their columns differ from CreateStatement.
    ''' </summary>
    Private Function CreateLocalDatabase() As Boolean
        LocalDatabaseExists = True
        Dim TableNames As Generic.List(Of String) = Nothing
        Dim LocalDB As SqlServerCe.SqlCeConnection = ConnectToSQLServerCe(Me.LocalDatabaseFullConnectionString)
        LocalDB.Open()
        If GetTableNames(LocalDB, TableNames) Then
            For Each Table As KeyValuePair(Of String, SQLTableInfo) In Tables
                If Not TableNames.Contains(Table.Key) Then
                    Logger.LogMessage(Logger.LogLevel.info, "Table [{0}] is missing from the local database and will be created.", Table.Key)
                    Try
                        Dim Cmd As SqlServerCe.SqlCeCommand = LocalDB.CreateCommand
                        Cmd.CommandText = Table.Value.CreateStatement
                        Cmd.ExecuteNonQuery()
                        Logger.LogMessage(Logger.LogLevel.info, "Table [{0}] created in the local database.", Table.Key)
                    Catch ex As Exception
                        Logger.LogMessage(Logger.LogLevel.alert, "Failed to create a table in the local database.", ex)
                        LocalDatabaseExists = False
                    End Try
                End If
            Next
        End If
        LocalDB.Close()
    End Function

    ''' <summary>
    ''' SqlCeEngine.CreateDatabase throws if the file already exists, so callers check File.Exists
    ''' or delete the file first. Tables are created empty; rows arrive only through CopyHostTable.
    ''' Any failure is logged and returns False.
    ''' </summary>
    Private Function CreateLocalHostDatabaseCopy(ByVal DatabaseFilename As String, ByVal ConnectionString As String) As Boolean
        Try
            Dim DbPath As String = System.IO.Path.GetDirectoryName(DatabaseFilename)
            If Not Directory.Exists(DbPath) Then
                Directory.CreateDirectory(DbPath)
            End If
            Dim Engine As New SqlCeEngine(ConnectionString)
            Engine.CreateDatabase()
            Dim LocalDB As SqlServerCe.SqlCeConnection = ConnectToSQLServerCe(ConnectionString)
            LocalDB.Open()
            CreateLocalTables(LocalDB)
            LocalDB.Close()
            LocalDatabaseExists = True
            Return True
        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Failed to create the local database.", ex)
            Return False
        End Try
    End Function

    Private Function CreateLocalTables(ByVal Connection As SqlServerCe.SqlCeConnection) As Boolean
        Try
            For Each TableInfo As SQLTableInfo In Tables.Values
                ' Each CREATE has its own Try, so one failing table does not stop the rest. The
                ' function returns True once the loop ends, whatever the individual results.
                Try
                    Dim Cmd As SqlServerCe.SqlCeCommand = Connection.CreateCommand
                    Cmd.CommandText = TableInfo.CreateStatement
                    Cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Logger.LogMessage(Logger.LogLevel.alert, "Failed to create the local database tables.", ex)
                End Try
            Next
            Return True
        Catch ex As Exception
            Logger.LogMessage(Logger.LogLevel.alert, "Failed to create the local database tables.", ex)
            Return False
        End Try
    End Function

#End Region
End Class
End Namespace
