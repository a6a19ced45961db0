' Runs a background worker that deletes old rows from the EventLog and TagObservationLog SQL
' Server tables in batches. ThreadMain blocks on three wait handles: shutdown, a configuration
' reload raised by UpdateConfig, and a purge request raised by a timer callback. The timer is
' one-shot: it first fires a minute after start, and each purge re-arms it for the next 3 a.m.
' ConfigureOptions rebuilds purgeConfig, which maps each delete command to its retention days and
' drives one PurgeTable call per table over a shared connection.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Windows.Forms
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.Data
Imports System.Data


#Region "Namespaces"
Namespace GalaxyTrack_Core
#End Region


#Region "Classes"
Public Class DatabasePurgeManager
    Inherits ThreadManager

    Private PurgeTimer As System.Timers.Timer
    Private isOperating As Boolean = False
    ''' <summary>
    ''' Signalled while no purge is running; PerformPurgeOperations resets it for its duration and
    ''' ShutdownManager waits on it.
    ''' </summary>
    Private purgeIdleEvent As ManualResetEvent
    Private updateConfigEvent As AutoResetEvent
    Private forcePurgeEvent As AutoResetEvent
    ''' <summary>
    ''' Keyed by delete command text with retention days as the value; SortedList orders entries by
    ''' key, so the EventLog command runs before the TagObservationLog one.
    ''' </summary>
    Private purgeConfig As SortedList(Of String, Integer)

    ' Constants for table delete commands
    Private Const FmtPurgeEventLog As String = "DELETE TOP (@batch) EventLog WHERE Timestamp < @purgeDate SELECT @rowCnt=@@ROWCOUNT"
    Private Const FmtPurgeTagObservationLog As String = "DELETE TOP (@batch) TagObservationLog WHERE Timestamp < @purgeDate SELECT @rowCnt=@@ROWCOUNT"

    Public Overrides ReadOnly Property Name As String
        Get
            Return "DatabasePurgeManager"
        End Get
    End Property

    Public Sub New()
        updateConfigEvent = New AutoResetEvent(False)
        forcePurgeEvent = New AutoResetEvent(False)
        purgeConfig = New SortedList(Of String, Integer)
    End Sub

    Public Sub UpdateConfig()
        updateConfigEvent.Set()
    End Sub

    Protected Overrides Sub ThreadMain()
        InitManager()

        ' The array order fixes the indexes WaitAny returns to the Select Case below.
        Dim eventHandles As WaitHandle() = New WaitHandle() {ShutdownEvent, updateConfigEvent, forcePurgeEvent}
        Dim nEvIdx As Integer = Threading.WaitHandle.WaitTimeout

        While True
            If ShutdownEvent.WaitOne(0, False) Then
                Exit While
            End If

            nEvIdx = WaitHandle.WaitAny(eventHandles)
            Select Case nEvIdx
                ' Shutdown needs no work here; the loop goes back to the non-blocking
                ' ShutdownEvent check at its top.
                Case 0
                Case 1
                    ConfigureOptions()
                Case 2
                    PerformPurgeOperations()
            End Select
        End While

        ShutdownManager()
    End Sub

    ''' <summary>
    ''' Load up the gear right here
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub InitManager()
        AppLogger.LogMsgUncond(LogLevel.Config, "DatabasePurgeManager thread started")
        ' Retention is read before the timer is created, so the first purge already has its table
        ' list.
        ConfigureOptions()

        ' Establish operation guard
        purgeIdleEvent = New ManualResetEvent(True)

        ' Create the timer and start it off
        PurgeTimer = New Timers.Timer(60000) ' 60 seconds, kickoff every minute to check purge criteria
        ' Fires once only; PerformPurgeOperations sets a new interval and re-enables it after each
        ' purge.
        PurgeTimer.AutoReset = False
        AddHandler PurgeTimer.Elapsed, AddressOf PurgeTimerElapsed
        PurgeTimer.Enabled = True
    End Sub

    Protected Sub ShutdownManager()
        AppLogger.LogMsgUncond(LogLevel.Config, "DatabasePurgeManager thread terminated")
        purgeIdleEvent.WaitOne()
    End Sub

    Private Sub ConfigureOptions()
        purgeConfig.Clear()
        ' A retention of 30 days or less leaves the table out, so it is not purged; e.g. 30 skips
        ' the table, while 31 purges rows older than 31 days.
        If (App.Configuration.EventLogPurgeDays > 30) Then
            purgeConfig.Add(FmtPurgeEventLog, App.Configuration.EventLogPurgeDays)
        End If
        If (App.Configuration.TagObservationLogPurgeDays > 30) Then
            purgeConfig.Add(FmtPurgeTagObservationLog, App.Configuration.TagObservationLogPurgeDays)
        End If
    End Sub

    Private Sub PerformPurgeOperations()
        purgeIdleEvent.Reset()
        isOperating = True

        ' PurgeTable closes the connection after each table and reopens it when closed, so one
        ' connection object serves every entry.
        Using sqldbConn As New SqlClient.SqlConnection(AppDataPaths.AppDataFolders.GetSqlConnectionString())
            For Each tblKVP As KeyValuePair(Of String, Integer) In purgeConfig
                ' Batch size is 1000 and the cutoff is now minus the retention; e.g. 90 days run
                ' at 03:00 deletes rows stamped before 03:00 ninety days earlier.
                PurgeTable(sqldbConn, tblKVP.Key, 1000, Now.AddDays(-tblKVP.Value))
            Next
        End Using

        '
        ' Schedule next event here
        '
        Dim nextPurgeTime As Date = DateTime.Now

        ' At or after 03:00 the next run is tomorrow; e.g. finishing at 14:30 gives 03:00 next
        ' day, 45,000,000 ms, while 01:00 gives 03:00 today, 7,200,000 ms.
        If (DateTime.Now.TimeOfDay.CompareTo(New TimeSpan(3, 0, 0)) >= 0) Then
            nextPurgeTime = DateTime.Now.AddDays(1).Date.AddHours(3) ' Tomorrow at 3am
        Else
            nextPurgeTime = DateTime.Now.Date.AddHours(3) ' Today at 3am
        End If

        PurgeTimer.Interval = nextPurgeTime.Subtract(DateTime.Now).TotalMilliseconds
        PurgeTimer.Enabled = True

        purgeIdleEvent.Set()
        isOperating = False
    End Sub

    ''' <summary>
    ''' Runs on a timer thread and only signals forcePurgeEvent, so the purge itself runs on the
    ''' manager thread through ThreadMain.
    ''' </summary>
    Private Sub PurgeTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        forcePurgeEvent.Set()
    End Sub

#Region "SQL Purge Mechanics"
    ''' <summary>
    ''' Purge a table full of cruft.
    ''' </summary>
    ''' <param name="Source"></param>
    ''' <param name="DeleteSqlCmd"></param>
    ''' <param name="BatchCount"></param>
    ''' <param name="PurgeDate"></param>
    ''' <returns></returns>
    ''' <remarks>This routine must remain atomic in action</remarks>
    Public Shared Function PurgeTable(ByVal Source As IDbConnection, ByVal DeleteSqlCmd As String, ByVal BatchCount As Integer, ByVal PurgeDate As Date) As Boolean
        ' Stays False unless the transaction commits.
        PurgeTable = False

        Try
            If (Source.State = ConnectionState.Closed) Then
                Source.Open()
            End If

            Dim ProcCmd As IDbCommand
            Dim ParamBatch, ParamPurgeDate, ParamResultRows As IDbDataParameter
            Dim purgedRows As Integer

            ProcCmd = Source.CreateCommand
            ProcCmd.CommandText = DeleteSqlCmd

            ParamBatch = ProcCmd.CreateParameter
            ParamBatch.ParameterName = "@batch"
            ParamBatch.Value = BatchCount

            ParamPurgeDate = ProcCmd.CreateParameter
            ParamPurgeDate.ParameterName = "@purgeDate"
            ParamPurgeDate.DbType = DbType.DateTime
            ParamPurgeDate.Value = PurgeDate

            ParamResultRows = ProcCmd.CreateParameter
            ParamResultRows.ParameterName = "@rowCnt"
            ParamResultRows.Direction = ParameterDirection.Output
            ParamResultRows.Value = BatchCount

            ProcCmd.Parameters.Add(ParamBatch)
            ProcCmd.Parameters.Add(ParamPurgeDate)
            ProcCmd.Parameters.Add(ParamResultRows)

            ' Seeding purgedRows with BatchCount makes the loop run at least once.
            purgedRows = BatchCount

            ' Performing the purge inside a transaction
            Dim txn As IDbTransaction = Source.BeginTransaction()
            Try
                ProcCmd.Transaction = txn

                ' Repeats while a full batch was deleted; e.g. 2,500 old rows with batch 1000
                ' delete 1000, 1000, then 500 and stop, and exactly 2,000 need a third pass that
                ' deletes 0.
                While ((BatchCount = purgedRows))
                    ProcCmd.ExecuteNonQuery()
                    purgedRows = SqlConnectionManager.GetIntegerValue(CType(ProcCmd.Parameters("@rowCnt"), IDbDataParameter).Value, 0)
                End While

                ' All batches share one transaction, so a failure in any batch rolls back the rows
                ' deleted by earlier ones.
                txn.Commit()
                Return True
            Catch xE As Exception
                AppLogger.LogMsg(LogLevel.ErrorImsg, "Database error.", xE)
                Try
                    txn.Rollback()
                Catch xE2 As Exception
                    AppLogger.LogMsg(LogLevel.ErrorImsg, "Database error.", xE2)
                End Try
            End Try
        Catch xE As Exception
            AppLogger.LogMsg(LogLevel.ErrorImsg, "Database error.", xE)
        Finally
            ' Closes the connection even when the caller passed it in already open.
            Source.Close()
        End Try
    End Function
#End Region

End Class
#End Region


#Region "Namespaces"
End Namespace
#End Region
