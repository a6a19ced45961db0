' Persists RFID tag observations in a local SQL Server Compact file so they can be queued and
' later drained oldest first. The outer store owns a nested SqlCeTagDatabase helper that creates,
' opens and queries the file. It also keeps an in-memory count of stored rows, mirrored into a
' ManualResetEvent that is signaled while the count is above zero. CreateAndOpen must run before
' any add, read or remove call: it creates the file and version file when absent, applies
' migrations keyed on the version file, creates missing tables and loads the starting count.
' Consumers call TryReadNext, then RemoveObservation with the returned key once the row is
' handled.
Imports RenleTro.GalaxyTrack.Midalor
Imports RenleTro.Data
Imports RenleTro.Logger
Imports RenleTro.RFID.EPCglobal.TDS
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports System.Threading
Imports System.IO

Namespace TagObservationStorage
    <LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))> _
    Friend Class TagObservationStore

        ''' <summary>
        ''' Version written to the side version file after creation or migration;
        ''' CheckAndUpgradeLocalStorage compares the file's first line against this value.
        ''' </summary>
        Private Const ExpectedDBVersion As String = "1.2"

        Private Const DBVersionTable As String = "DBVersionMidalor"

        Private Const SDFDB As String = "TagObservationStoreMidalor.sdf"

        ''' <summary>
        ''' The IdentKey identity column starts at 1 and steps by 1, giving each row the key that
        ''' ReadNextObservation returns and DeleteObservation takes.
        ''' </summary>
        Private Const CreateObsLogTableSql As String = "CREATE TABLE TagObservationLog ( Timestamp datetime NOT NULL, TagId nvarchar(60) NOT NULL, StationName nvarchar(20) NOT NULL, ReaderId int NOT NULL, Antenna int NOT NULL, ObsType nchar(1) NOT NULL, ErrorCode int NULL, Code1 nvarchar(30) NULL, OrderNumber nvarchar(50) NULL, LotNumber nvarchar(50) NULL, CustomerNumber nvarchar(20) NULL, IdentKey int IDENTITY(1,1) PRIMARY KEY )"

        ''' <summary>
        ''' Script run when the version file is missing; its statements are executed in array order.
        ''' </summary>
        Private Shared ReadOnly CreateObsLogTableScript As String()

        ''' <summary>
        ''' Statements that bring a version 1.1 schema to 1.2 by redefining Code1 as nvarchar(30)
        ''' NULL.
        ''' </summary>
        Private Shared ReadOnly Upgrade1_1to_1_2 As String()

        ''' <summary>
        ''' Maps each table name to its CREATE statement; the keys are matched against
        ''' information_schema table names to find missing tables.
        ''' </summary>
        Private Shared ColumnsAndTypeTSQL As SortedList(Of String, String)

        Shared Sub New()
            ' LicenseManager.Validate throws when no valid license is granted, so a failure here
            ' makes the type initializer fail and the class unusable; the nested helper does the
            ' same check.
            LicenseManager.Validate(GetType(TagObservationStore))
            CreateObsLogTableScript = New String() {CreateObsLogTableSql, ""}
            Upgrade1_1to_1_2 = New String() { _
                "ALTER TABLE TagObservationLog " & _
                   "ALTER COLUMN Code1 nvarchar(30) NULL "}
        End Sub

        ''' <summary>
        ''' Layer over SqlCeConnectionManager whose methods build SQL text for the tag tables and
        ''' turn exceptions into logged False results.
        ''' </summary>
        <LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))> _
        Private Class SqlCeTagDatabase
            Inherits SqlCeConnectionManager

            Shared Sub New()
                LicenseManager.Validate(GetType(SqlCeTagDatabase))
            End Sub

#Region " Database Lifetime "

            Public Function DatabaseFileExists(ByVal sdfPath As String) As Boolean

                Return File.Exists(sdfPath)
            End Function

            ''' <summary>
            ''' On failure the caller must ignore the list, because after an exception it may hold
            ''' only the names read so far.
            ''' </summary>
            Public Function LoadTableNames(ByRef tableNames As List(Of String)) As Boolean

                ' Cleared first so a failure before the list is built leaves Nothing rather than
                ' the caller's old list.
                tableNames = Nothing
                Try
                    tableNames = New List(Of String)
                    Using reader As IDataReader = ExecuteQuery("SELECT * FROM information_schema.Tables WHERE TABLE_TYPE != 'SYSTEM_TABLE'")
                        While reader.Read()
                            tableNames.Add(GetStringValue(reader("TABLE_NAME"), "", True))
                        End While
                    End Using
                    Return True
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "Unable to retrieve table names from the database: {0}", ex)
                End Try
                Return False
            End Function

            Public Function LoadMatchingRecords(ByVal componentName As String, _
                                                ByRef versions As List(Of String)) As Boolean

                versions = Nothing
                Try
                    versions = New List(Of String)
                    ' Each matching CompVersion row is appended, so an unknown component name
                    ' yields True with an empty list.
                    Using reader As IDataReader = ExecuteQuery(String.Format("SELECT CompVersion FROM DBVersionMidalor WHERE ComponentName = {0}", AsValueString(componentName, 128, False)))
                        While reader.Read()
                            versions.Add(GetStringValue(reader("CompVersion"), "", True))
                        End While
                    End Using
                    Return True
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "Unable to retrieve DB version from the database: {0}", ex)
                End Try
                Return False
            End Function

            ''' <summary>
            ''' Returns False without touching the database when the connection is closed. Otherwise
            ''' True only if table names were read and every absent table listed in
            ''' ColumnsAndTypeTSQL was created; a failed CREATE is logged and the loop continues
            ''' with the remaining tables.
            ''' </summary>
            Public Function CreateMissingTables() As Boolean

                If Not Me.IsOpen Then
                    Return False
                End If

                Dim bReturn As Boolean = False
                Dim tableNames As List(Of String) = Nothing
                If LoadTableNames(tableNames) Then
                    bReturn = True

                    ' SortedList enumerates by key, so DBVersionMidalor is handled before
                    ' TagObservationLog.
                    For Each x In ColumnsAndTypeTSQL

                        If Not tableNames.Contains(x.Key) Then
                            AppLogger.LogMsg(LogLevel.Audit, "Creating table {0}", x.Key)
                            Try
                                ExecuteNonQuery(x.Value)
                                AppLogger.LogMsg(LogLevel.Audit, "Table {0} successfully created.", x.Key)
                            Catch sEx As Exception
                                AppLogger.LogMsg(LogLevel.Warning, "Failed to create table: {0}", sEx)
                                bReturn = False
                            End Try
                        End If
                    Next
                End If

                Return bReturn
            End Function

            ''' <summary>
            ''' Creates the folder if needed, then an empty database file, then all tables. Any
            ''' exception is logged and yields False.
            ''' </summary>
            Public Function CreateDatabaseFile(ByVal dbPath As String, ByVal connectionString As String) As Boolean

                Try
                    Dim dbFolder = Path.GetDirectoryName(dbPath)
                    If Not Directory.Exists(dbFolder) Then
                        Directory.CreateDirectory(dbFolder)
                    End If

                    Using crdb As New SqlCeEngine(connectionString)
                        crdb.CreateDatabase()
                    End Using

                    ' This raw connection is independent of the inherited managed connection,
                    ' which CreateAndOpen opens afterwards.
                    Dim sqlCE As New SqlCeConnection(connectionString)
                    sqlCE.Open()
                    CreateTagObsTables(sqlCE)
                    sqlCE.Close()

                    Return True
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "Failed to create new DB: {0}", ex)
                End Try
                Return False
            End Function

            ''' <summary>
            ''' Runs each CREATE statement in key order; a failing statement is logged and skipped,
            ''' so the result is True as long as the loop itself completes.
            ''' </summary>
            Private Function CreateTagObsTables(ByVal sqlCE As SqlCeConnection) As Boolean

                Try
                    For Each createSql In ColumnsAndTypeTSQL.Values
                        Try
                            Dim cmd As SqlCeCommand = sqlCE.CreateCommand()
                            cmd.CommandText = createSql
                            cmd.ExecuteNonQuery()
                        Catch subEx As Exception
                            AppLogger.LogMsg(LogLevel.Error, "Problem creating table: {0}", subEx)
                        End Try
                    Next

                    Return True
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "Problem creating table: {0}", ex)
                End Try
                Return False
            End Function

#End Region

#Region " Storage and Retrieval of Observations "

            ''' <summary>
            ''' Used to resynchronize StoredCount after opening and after a failed insert or delete.
            ''' </summary>
            Public Function QueryObservationCount() As Integer

                Return ExecuteSingleIntegerQuery("SELECT COUNT(*) FROM TagObservationLog")
            End Function

            ''' <summary>
            ''' The numeric limits passed to AsValueString match the column widths in the CREATE
            ''' statement (60, 20, 30, 50, 50, 20), and the trailing flag is True only for the
            ''' nullable columns. TagId is filled from EPCData, and the timestamp format stops at
            ''' seconds.
            ''' </summary>
            Public Function InsertObservation(ByVal obs As TagObservation) As Boolean

                Try
                    Dim sqlText As String = String.Format("INSERT INTO TagObservationLog ( " & _
                       "Timestamp, " & _
                       "TagId, " & _
                       "StationName, " & _
                       "ReaderId, " & _
                       "Antenna, " & _
                       "ObsType, " & _
                       "ErrorCode, " & _
                       "Code1, " & _
                       "OrderNumber, " & _
                       "LotNumber, " & _
                       "CustomerNumber " & _
                       ") VALUES ({0}, {1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}, {9}, {10})", _
                       AsValueString(obs.Timestamp, "yyyy-MM-dd HH:mm:ss", False), _
                       AsValueString(obs.EPCData, 60, False), _
                       AsValueString(obs.StationName, 20, False), _
                       AsValueString(obs.ReaderId), _
                       AsValueString(obs.Antenna), _
                       AsValueString(obs.ObsTypeAsChar, False), _
                       AsValueString(obs.ErrorCode), _
                       AsValueString(obs.Code1, 30, True), _
                       AsValueString(obs.OrderNumber, 50, True), _
                       AsValueString(obs.LotNumber, 50, True), _
                       AsValueString(obs.CustomerNumber, 20, True))
                    ' ExecuteNonQuery's affected-row count must be exactly one for success.
                    Return (ExecuteNonQuery(sqlText) = 1)
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "Unable to save tag observation to db: {0}", ex.Message)
                End Try
                Return False
            End Function

            ''' <summary>
            ''' Returns the row with the earliest Timestamp without removing it, so a repeated call
            ''' returns that row again unless it was deleted. With no rows it returns False and
            ''' leaves both arguments unchanged; after a field read error they may already hold
            ''' partial values. Rows with equal timestamps have no defined order.
            ''' </summary>
            Public Function ReadNextObservation(ByRef identKey As Integer, _
                                                ByRef obs As TagObservation) As Boolean

                Dim bReturn As Boolean = False
                Try
                    Dim returnReader As SqlCeDataReader = ExecuteQuery("SELECT * FROM TagObservationLog ORDER BY Timestamp")
                    If returnReader IsNot Nothing Then
                        Try
                            If returnReader.Read Then
                                identKey = CInt(returnReader("IdentKey"))
                                obs = New TagObservation()
                                ' Null columns fall back to defaults: MinValue for the time, -1
                                ' for reader and antenna, 0 for the error code, an empty string
                                ' for Code1 and Nothing for the order, lot and customer fields.
                                obs.Timestamp = GetDateValue(returnReader("Timestamp"), DateTime.MinValue)
                                EPCEncodingFactory.TryParse(GetStringValue(returnReader("TagId"), Nothing), obs.TagId)
                                obs.StationName = GetStringValue(returnReader("StationName"), "")
                                obs.ReaderId = GetIntegerValue(returnReader("ReaderId"), -1)
                                obs.Antenna = GetIntegerValue(returnReader("Antenna"), -1)
                                obs.SetObsType(CChar(returnReader("ObsType")))
                                obs.ErrorCode = GetIntegerValue(returnReader("ErrorCode"), 0)
                                obs.Code1 = GetStringValue(returnReader("Code1"), "")
                                obs.OrderNumber = GetStringValue(returnReader("OrderNumber"), Nothing)
                                obs.LotNumber = GetStringValue(returnReader("LotNumber"), Nothing)
                                obs.CustomerNumber = GetStringValue(returnReader("CustomerNumber"), Nothing)
                                bReturn = True
                            End If
                        Catch exi As Exception
                            AppLogger.LogMsg(LogLevel.Error, "Unable to retrieve value from local DB: {0}", exi)
                            bReturn = False
                        Finally
                            ' Closes the reader whether the field reads succeeded or failed.
                            returnReader.Close()
                        End Try
                    End If
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "Unable to retrieve value from local DB: {0}", ex)
                End Try
                Return bReturn
            End Function

            ''' <summary>
            ''' Deletes by primary key; True only when exactly one row went, so a key already
            ''' deleted returns False.
            ''' </summary>
            Public Function DeleteObservation(ByVal identKey As Integer) As Boolean

                Try
                    Dim sqlText As String = String.Format("DELETE FROM TagObservationLog WHERE IdentKey = {0}", _
                                                          AsValueString(identKey))
                    Return (ExecuteNonQuery(sqlText) = 1)
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "Unable to delete tag observation from db: {0}", ex)
                End Try
                Return False
            End Function

#End Region

        End Class

        'File lOcations set at instanciation time
        Private mSDFDB As String
        ''' <summary>
        ''' The schema version lives in this text file beside the database file, not in the
        ''' DBVersionMidalor table.
        ''' </summary>
        Private mDbVersionFile As String
        Private mSDFConnString As String

        ''' <summary>
        ''' Assigned only from CreateMissingTables' result in CreateAndOpen and cleared by Close;
        ''' while False, CreateAndOpen runs the table check.
        ''' </summary>
        Private mIsOpen As Boolean = False
        Private mSqlDBMgr As SqlCeTagDatabase = New SqlCeTagDatabase
        ''' <summary>
        ''' Starts unsignaled; only the StoredCount setter sets or resets it.
        ''' </summary>
        Private mNonEmptyEvent As System.Threading.ManualResetEvent = New System.Threading.ManualResetEvent(False)
        ''' <summary>
        ''' Cached row count, changed by one on each successful add or remove and reloaded from the
        ''' database when an operation fails.
        ''' </summary>
        Private mStoredCount As Integer = 0

#Region " Constructors "

        ''' <summary>
        ''' Only computes paths and the table list; nothing touches disk until CreateAndOpen.
        ''' Example: dbDirectory C:\data gives the file C:\data\TagObservationStoreMidalor.sdf and
        ''' the connection string "Data Source=C:\data\TagObservationStoreMidalor.sdf".
        ''' </summary>
        Public Sub New(ByVal dbDirectory As String)

            ' This list is Shared but rebuilt by every instance constructor. CreateTagObsTables and
            ' CreateMissingTables create the tables listed here.
            ColumnsAndTypeTSQL = New SortedList(Of String, String)
            ColumnsAndTypeTSQL.Add("DBVersionMidalor", "CREATE TABLE DBVersionMidalor (ComponentName nvarchar(32) NOT NULL PRIMARY KEY, CompVersion nvarchar(16) NOT NULL)")
            ColumnsAndTypeTSQL.Add("TagObservationLog", CreateObsLogTableSql)
            mSDFDB = Path.Combine(dbDirectory, SDFDB)
            mDbVersionFile = Path.Combine(dbDirectory, "DBVersionMidalor.now")
            mSDFConnString = String.Concat("Data Source=", mSDFDB, "")

        End Sub

#End Region

        ''' <summary>
        ''' Same value as the private StoredCount, exposed read-only.
        ''' </summary>
        Public ReadOnly Property CurrentCount() As Integer
            Get
                Return Me.StoredCount
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return Me.StoredCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Callers can block on this handle until at least one observation is stored; as a
        ''' manual-reset event it stays signaled until the count drops to zero or below.
        ''' </summary>
        Public ReadOnly Property NonEmptyHandle() As WaitHandle
            Get
                Return Me.mNonEmptyEvent
            End Get
        End Property

        Public Sub CreateAndOpen()

            If Not Me.mSqlDBMgr.DatabaseFileExists(Me.mSDFDB) Then
                Me.mSqlDBMgr.CreateDatabaseFile(Me.mSDFDB, Me.mSDFConnString)
                ' A newly created file already has the current tables, so the version file is
                ' written as current and the migration step below does nothing.
                UpdateDBVersionFile(ExpectedDBVersion)
            End If

            'Open and upgrade if needed
            Me.mSqlDBMgr.OpenDatabase(Me.mSDFConnString)
            If Me.mSqlDBMgr.IsOpen Then
                ' Migration runs before CreateMissingTables so upgrade statements act on existing
                ' tables, then any table still absent is created.
                CheckAndUpgradeLocalStorage()
                If Not Me.mIsOpen Then
                    Me.mIsOpen = Me.mSqlDBMgr.CreateMissingTables()
                End If

                Me.StoredCount = Me.mSqlDBMgr.QueryObservationCount()
            Else
                ' If opening failed the count is zeroed, which also resets the non-empty event.
                Me.StoredCount = 0
            End If
        End Sub

        Private Sub UpdateDBVersionFile(ByVal versionInfo As String)
            ' False means overwrite, so the file holds a single version line.
            Using writer = New StreamWriter(mDbVersionFile, False, System.Text.UTF8Encoding.UTF8)
                writer.WriteLine(ExpectedDBVersion)
            End Using
        End Sub

        Private Sub CheckAndUpgradeLocalStorage()

            Dim currVersion As String = ""
            If File.Exists(mDbVersionFile) Then
                Using reader = New StreamReader(mDbVersionFile)
                    currVersion = reader.ReadLine()
                End Using
            Else
                ' A missing version file is treated as the oldest layout, which triggers the table
                ' creation script below.
                currVersion = "1.0-create"
            End If

            ' Each migration branch runs its statements and then rewrites the version file so it
            ' runs only once. Example: a file reading 1.1 gets the Code1 ALTER, is rewritten to
            ' 1.2, and the next start matches ExpectedDBVersion and does nothing.
            If currVersion = "1.0-create" Then
                AppLogger.LogMsgUncond(LogLevel.Audit, "Migrating database {0}: from {1} to {2}", SDFDB, currVersion, ExpectedDBVersion)
                For Each sqlStr In CreateObsLogTableScript
                    mSqlDBMgr.ExecuteNonQuery(sqlStr)
                Next
                Using writer = New StreamWriter(mDbVersionFile, False, System.Text.UTF8Encoding.UTF8)
                    writer.WriteLine(ExpectedDBVersion)
                End Using
                AppLogger.LogMsgUncond(LogLevel.Audit, "Migrated database {0}: from {1} to {2}", SDFDB, currVersion, ExpectedDBVersion)
            ElseIf currVersion = "1.1" Then
                AppLogger.LogMsgUncond(LogLevel.Audit, "Migrating database {0}: from {1} to {2}", SDFDB, currVersion, ExpectedDBVersion)
                For Each sqlStr In Upgrade1_1to_1_2
                    mSqlDBMgr.ExecuteNonQuery(sqlStr)
                Next
                Using writer = New StreamWriter(mDbVersionFile, False, System.Text.UTF8Encoding.UTF8)
                    writer.WriteLine(ExpectedDBVersion)
                End Using
                AppLogger.LogMsgUncond(LogLevel.Audit, "Migrated database {0}: from {1} to {2}", SDFDB, currVersion, ExpectedDBVersion)
            ElseIf currVersion = ExpectedDBVersion Then
                ' Already up to date
            Else
                ' An unrecognized version is only logged; the file is left unchanged and startup
                ' continues.
                AppLogger.LogMsg(LogLevel.Warning, "Unknown database version: {0}", currVersion)
            End If
        End Sub

        ''' <summary>
        ''' Clearing mIsOpen makes the next CreateAndOpen re-run the missing-table check.
        ''' </summary>
        Public Sub Close()

            Me.mSqlDBMgr.CloseDatabase()
            Me.mIsOpen = False
        End Sub

        ''' <summary>
        ''' On success the count rises by one, for example 3 to 4; on failure it is reloaded from
        ''' the table rather than assumed unchanged.
        ''' </summary>
        Public Sub AddObservation(ByVal obs As TagObservation)

            If Me.mSqlDBMgr.InsertObservation(obs) Then
                Me.StoredCount = Me.StoredCount + 1
            Else
                AppLogger.LogMsg(LogLevel.Error, "Failed to add an observation: {0}", obs)
                Me.StoredCount = Me.mSqlDBMgr.QueryObservationCount()
            End If
        End Sub

        ''' <summary>
        ''' The key returned here is what RemoveObservation expects once the observation has been
        ''' handled.
        ''' </summary>
        Public Function TryReadNext(ByRef identKey As Integer, ByRef obs As TagObservation) As Boolean

            Return Me.mSqlDBMgr.ReadNextObservation(identKey, obs)
        End Function

        ''' <summary>
        ''' Mirrors AddObservation: success decrements the count (1 to 0 resets the event), failure
        ''' reloads it from the database.
        ''' </summary>
        Public Sub RemoveObservation(ByVal identKey As Integer)

            If Me.mSqlDBMgr.DeleteObservation(identKey) Then
                Me.StoredCount = Me.StoredCount - 1
            Else
                AppLogger.LogMsg(LogLevel.Error, "Failed to delete an observation: pkid = {0}", identKey)
                Me.StoredCount = Me.mSqlDBMgr.QueryObservationCount()
            End If
        End Sub

        ''' <summary>
        ''' Every count change in this class goes through this setter, so the event tracks the
        ''' value: any positive count sets it, zero or negative resets it.
        ''' </summary>
        Private Property StoredCount() As Integer
            Get
                Return Me.mStoredCount
            End Get
            Set(ByVal value As Integer)
                Me.mStoredCount = value
                If Me.mStoredCount > 0 Then
                    Me.mNonEmptyEvent.Set()
                Else
                    Me.mNonEmptyEvent.Reset()
                End If
            End Set
        End Property

    End Class

End Namespace
