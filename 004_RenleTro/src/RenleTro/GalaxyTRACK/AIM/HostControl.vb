' Buffers RFID tag observations and hook observations handed in by callers, and a worker thread
' forwards them to a station host through a TrackDataProxy. Callers queue items with
' LogTagObservation and LogHookObservation. ThreadMain drains both queues while the proxy's last
' call succeeded. While the link is down, it moves tag observations one per pass into a
' TagObservationStore under the common application data folder. Once the link returns, that store
' is sent one entry per pass before any live tag. SetStationStatus, Restart and the base class's
' StopEvent reach the loop through wait handles, and database lookups go to an optional
' DatabaseLookup that the loop also polls for availability.
Imports System.ServiceModel
Imports RenleTro.Threading
Imports System.IO
Imports RenleTro.Utility
Imports RenleTro.RFID.Epcglobal
Imports System.Threading
Imports Singletons

Namespace RenleTro.GalaxyTRACK.AIM
<CLSCompliant(False)>
Public Class HostControl
    Inherits ThreadManager

    Private Const c_intStationReplyTimeout_ms As Integer = 1000
    ''' <summary>
    ''' Hours until the next host database check, used after a successful check and after more than
    ''' 10 failed checks in a row.
    ''' </summary>
    Private Const c_intHostDBLoggingThresholdHours As Integer = 4

    ''' <summary>
    ''' Tags from LogTagObservation (capacity 500). The worker sends them to the host, or moves them
    ''' to m_TagBuffer while disconnected.
    ''' </summary>
    Private m_TagObsBlockingQueue As BlockingQueue(Of TagObservation)
    ''' <summary>
    ''' Hooks are sent only while connected, and unlike tags they are never moved to the local
    ''' store.
    ''' </summary>
    Private m_HookObsBlockingQueue As BlockingQueue(Of HookObservation)

    Private m_StationHostUri As Uri
    Private m_StationHostDBConnectionString As String

    ''' <summary>
    ''' Its LastCallSucceeded value serves as the connection state throughout the class.
    ''' </summary>
    Private m_StationControl As TrackDataProxy

    Private m_ControlStartTimestamp As DateTime
    Private m_NextStationHellotime As DateTime

    ''' <summary>
    ''' Set by Restart; the worker checks and resets it at the top of each pass.
    ''' </summary>
    Private m_evtRestartRequested As New ManualResetEvent(False)
    ''' <summary>
    ''' Set by SetStationStatus and on reconnect. It is also the lock object that keeps the three
    ''' status flags consistent with the signal.
    ''' </summary>
    Private m_evtStationStatusChanged As New ManualResetEvent(False)

    Private m_StationIsEnabled As Boolean = False
    Private m_StationIsRunning As Boolean = False
    Private m_ReaderOnLine As Boolean = False

    ''' <summary>
    ''' Disk-backed store of tags that arrived while disconnected; IsComplete is treated as "nothing
    ''' stored left to resend".
    ''' </summary>
    Private m_TagBuffer As TagObservationStore

    Private m_DatabaseLookup As DatabaseLookup

    ''' <summary>
    ''' Consecutive failed host database checks. Reset to 0 after a success, or after the eleventh
    ''' failure is logged.
    ''' </summary>
    Private m_HostDBFailedCheckCount As Integer = 0
    ''' <summary>
    ''' Time the link may stay down before it is probed again; it also caps the worker's wait while
    ''' disconnected.
    ''' </summary>
    Private m_MaxLostTCPLinkTime_ms As Integer = 30000

    Private m_StationLocalCommonAppDataPath As String

    Public Sub New(ByVal Host As String, ByVal Port As Integer)
        MyClass.New(New Uri(BuildHostUriString(Host, Port)))
    End Sub

    Public Sub New(ByVal Host As String, ByVal Port As Integer, ByVal HostDbConnectionString As String)
        MyClass.New(New Uri(BuildHostUriString(Host, Port)), HostDbConnectionString)
    End Sub

    Public Sub New(ByVal HostUri As Uri)
        MyClass.New(HostUri, Nothing)
    End Sub

    ''' <summary>
    ''' Other constructors end here. Without a connection string no DatabaseLookup exists, so every
    ''' lookup method returns False.
    ''' </summary>
    Public Sub New(ByVal HostUri As Uri, ByVal HostDbConnectionString As String)
        MyBase.New()

        m_StationHostUri = HostUri

        m_TagObsBlockingQueue = New BlockingQueue(Of TagObservation)(500)
        m_HookObsBlockingQueue = New BlockingQueue(Of HookObservation)(100)

        m_StationControl = New TrackDataProxy(HostUri)

        ' The "StationData" folder is created when missing so the tag store and database lookup
        ' have somewhere to keep local copies.
        m_StationLocalCommonAppDataPath = Path.Combine(GetCommonAppDataPath, "StationData")
        If Not Directory.Exists(m_StationLocalCommonAppDataPath) Then
            Directory.CreateDirectory(m_StationLocalCommonAppDataPath)
        End If

        m_TagBuffer = New TagObservationStore(m_StationLocalCommonAppDataPath)

        If HostDbConnectionString IsNot Nothing Then
            m_DatabaseLookup = New DatabaseLookup(HostDbConnectionString, m_StationLocalCommonAppDataPath)
        Else
            m_DatabaseLookup = Nothing
        End If

    End Sub

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event TagObservationSent As TagObservationSentDelegate
    Public Event TagObservationStored As TagObservationStoredDelegate

    ''' <summary>
    ''' Returns the common application data folder for the station,
    ''' built from the company and product names.
    ''' </summary>
    Public Function GetCommonAppDataPath() As String
        ' A Static local in an instance method is kept per instance, so the folder path is built
        ' once and reused. The names each get a trailing backslash, so the result ends in a
        ' separator.
        Static returnCommonAppDataPath As String = Nothing
        If returnCommonAppDataPath Is Nothing Then
            returnCommonAppDataPath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            returnCommonAppDataPath = Path.Combine(returnCommonAppDataPath, My.Application.Info.CompanyName & "\")
            returnCommonAppDataPath = Path.Combine(returnCommonAppDataPath, My.Application.Info.ProductName & "\")
        End If
        Return returnCommonAppDataPath
    End Function

    Private Shared Function BuildHostUriString(ByVal Host As String, ByVal Port As Integer) As String
        Return "http://" & Host & ":" & Port.ToString() & "/"
    End Function

    Public Sub Restart(ByVal Host As String, ByVal Port As Integer, ByVal HostDBConnectionString As String)
        Restart(New Uri(BuildHostUriString(Host, Port)), HostDBConnectionString)
    End Sub

    ''' <summary>
    ''' Does not reconnect by itself: it stores the target and signals. The worker then switches the
    ''' endpoint, rebuilds the DatabaseLookup and forces a probe at the start of its next pass.
    ''' </summary>
    Public Sub Restart(ByVal HostUri As Uri, ByVal HostDBConnectionString As String)
        m_StationHostUri = HostUri
        m_StationHostDBConnectionString = HostDBConnectionString
        m_evtRestartRequested.Set()
    End Sub

    Public ReadOnly Property IsConnected() As Boolean
        Get
            If Not m_StationControl Is Nothing Then
                ' Reflects only the outcome of the most recent proxy call, not a live check.
                Return m_StationControl.LastCallSucceeded
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property TagObservationCount() As Integer
        Get
            Return m_TagBuffer.Count
        End Get
    End Property

    Public ReadOnly Property UpTime() As TimeSpan
        Get
            ' Measured from the start of ThreadMain; before the thread runs, the timestamp still
            ' holds its default value.
            Return Date.Now - m_ControlStartTimestamp
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "AIM.HostControl"
        End Get
    End Property

    ''' <summary>
    ''' Like the lookup methods below, this returns False without touching the ByRef arguments when
    ''' no DatabaseLookup exists.
    ''' </summary>
    Public Function Get_HookRecords(ByVal StartTime As DateTime, ByVal EndTime As DateTime, ByRef lstHookRecs As List(Of HookRecord)) As Boolean
        If m_DatabaseLookup IsNot Nothing Then
            Return m_DatabaseLookup.Get_HookRecords(StartTime, EndTime, lstHookRecs)
        Else
            Return False
        End If
    End Function

    Public Function GetPartDetailRecordsByFromPart(ByVal FromPart As String, _
                                                   ByRef PartDetailList As List(Of PartDetailRecord), _
                                                   ByRef RetrievedFromHost As Boolean, _
                                                   ByRef LocalCopyTimestamp As Date) As Boolean

        If m_DatabaseLookup IsNot Nothing Then
            Return m_DatabaseLookup.GetPartDetailRecordsByFromPart(FromPart, PartDetailList, RetrievedFromHost, LocalCopyTimestamp)
        Else
            Return False
        End If
    End Function

    Public Function GetPartDetailRecordByToPart(ByVal ToPart As String, _
                                                ByRef PartDetailRec As PartDetailRecord, _
                                                ByRef RetrievedFromHost As Boolean, _
                                                ByRef LocalCopyTimestamp As Date) As Boolean

        If m_DatabaseLookup IsNot Nothing Then
            Return m_DatabaseLookup.GetPartDetailRecordByToPart(ToPart, PartDetailRec, RetrievedFromHost, LocalCopyTimestamp)
        Else
            Return False
        End If

    End Function

    Public Function GetColorsFromMasterTable(ByRef ColorsList As List(Of ColorsRecord), _
                                             ByRef RetrievedFromHost As Boolean, _
                                             ByRef LocalCopyTimestamp As Date) As Boolean
        If m_DatabaseLookup IsNot Nothing Then
            Return m_DatabaseLookup.GetColorsFromMasterTable(ColorsList, RetrievedFromHost, LocalCopyTimestamp)
        Else
            Return False
        End If
    End Function

    Public Function GetProcessCodesFromMasterTable(ByRef ProcessCodeList As List(Of ProcessCodesRecord), _
                                               ByRef RetrievedFromHost As Boolean, _
                                               ByRef LocalCopyTimestamp As Date) As Boolean
        If m_DatabaseLookup IsNot Nothing Then
            Return m_DatabaseLookup.GetProcessCodesFromMasterTable(ProcessCodeList, RetrievedFromHost, LocalCopyTimestamp)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The lock makes the three flags and the signal change together; the worker reads the flags
    ''' under the same lock when it pushes them to the host.
    ''' </summary>
    Public Sub SetStationStatus(ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean)
        SyncLock m_evtStationStatusChanged

            m_StationIsEnabled = IsEnabled
            m_StationIsRunning = IsRunning
            m_ReaderOnLine = ReaderOnLine

            m_evtStationStatusChanged.Set()

        End SyncLock
    End Sub

    ''' <summary>
    ''' When the queue is shut, the observation is logged as a warning and dropped, and the caller
    ''' gets False.
    ''' </summary>
    Public Function LogTagObservation(ByVal TagObs As TagObservation) As Boolean
        If Not m_TagObsBlockingQueue.IsShut Then
            m_TagObsBlockingQueue.Enqueue(TagObs)
            Return True
        Else
            Logger.LogMessage(Logger.LogLevel.WarnLevel, String.Format("Queue is shut [{0}]", m_TagObsBlockingQueue.Count.ToString()))
            Return False
        End If
    End Function

    Public Function LogHookObservation(ByVal HookObs As HookObservation) As Boolean
        If Not m_HookObsBlockingQueue.IsShut Then
            m_HookObsBlockingQueue.Enqueue(HookObs)
            Return True
        Else
            Logger.LogMessage(Logger.LogLevel.WarnLevel, String.Format("Queue is shut [{0}]", m_HookObsBlockingQueue.Count.ToString()))
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each pass handles a restart, probes or tracks the link, then sends status, stored tags, live
    ''' tags and hooks, or stores tags while offline. It checks the database, then waits for a
    ''' signal or a timeout until StopEvent ends the loop.
    ''' </summary>
    Protected Overrides Sub ThreadMain()

        m_ControlStartTimestamp = Date.Now
        m_NextStationHellotime = Date.Now.Add(New TimeSpan(0, 0, 30))
        ' Stored observations are loaded before the loop so they can be resent ahead of new ones.
        m_TagBuffer.Initialize()

        ' The order matters: the Select Case below acts on the index that WaitAny returns (0
        ' status, 1 tag queued, 2 restart, 3 stop).
        Dim SignalledHandles(3) As WaitHandle
        SignalledHandles(0) = m_evtStationStatusChanged
        SignalledHandles(1) = m_TagObsBlockingQueue.WaitHandle
        SignalledHandles(2) = m_evtRestartRequested
        SignalledHandles(3) = StopEvent

        Dim WaitHandlesIdx As Integer = 0
        Dim ExitThread As Boolean = False
        ' Caps live tags per pass at 10, so hooks, status and the stop check still get their turn
        ' under steady traffic.
        Dim DesiredTagsToSend As Integer = 10
        Dim StationWasConnected As Boolean = False
        Dim LostTCPLinkTimer As New Stopwatch
        Dim StationProbeDue As Boolean = False
        Dim NextHostDBCheckTimestamp As DateTime = Date.Now.AddSeconds(30)
        Dim StationIsConnected As Boolean

        Do

            Try

                If m_evtRestartRequested.WaitOne(0, False) Then
                    m_evtRestartRequested.Reset()
                    RaiseEvent ConnectionStatusChanged(Me, StationWasConnected)

                    If IsDebuggerPresent Then
                        m_StationControl.GetStationDetails()
                    End If
                    m_StationControl.ChangeEndpoint(m_StationHostUri)
                    Me.m_DatabaseLookup = New DatabaseLookup(m_StationHostDBConnectionString, m_StationLocalCommonAppDataPath)
                    StationProbeDue = True

                End If

                ' The cached result of the last call decides the state unless a probe below
                ' refreshes it.
                StationIsConnected = m_StationControl.LastCallSucceeded

                If Not StationIsConnected Then

                    ' Example: once the link has been down more than 30000 ms, the timer is
                    ' cleared and a probe is forced.
                    If LostTCPLinkTimer.ElapsedMilliseconds > m_MaxLostTCPLinkTime_ms Then
                        LostTCPLinkTimer.Reset()
                        StationProbeDue = True
                    End If

                    If StationProbeDue Then

                        ' Acts as the probe; its success or failure shows up in LastCallSucceeded.
                        m_StationControl.GetStationStatus()

                        StationIsConnected = m_StationControl.LastCallSucceeded
                        If Not StationIsConnected Then
                            LostTCPLinkTimer.Reset()
                            LostTCPLinkTimer.Start()
                        End If

                        StationProbeDue = False

                    Else
                        ' Start on a running Stopwatch has no effect, so the timer keeps counting
                        ' from when the loss was first seen.
                        LostTCPLinkTimer.Start()
                    End If
                End If

                ' On reconnect, the status signal is set so the host gets the current flags. On
                ' loss, the timer restarts so the grace period is counted from now.
                If StationIsConnected <> StationWasConnected Then

                    If StationIsConnected Then
                        m_evtStationStatusChanged.Set()
                    Else
                        LostTCPLinkTimer.Reset()
                        LostTCPLinkTimer.Start()
                    End If

                    RaiseEvent ConnectionStatusChanged(Me, StationIsConnected)

                    StationWasConnected = StationIsConnected
                End If

                If StationIsConnected Then

                    ' The lock keeps SetStationStatus from changing the flags between sending them
                    ' and resetting the signal.
                    If m_evtStationStatusChanged.WaitOne(0, False) Then
                        SyncLock m_evtStationStatusChanged
                            m_StationControl.InvokeWithTimeout(ReplyTimeout, m_StationIsEnabled, m_StationIsRunning, m_ReaderOnLine)
                            m_evtStationStatusChanged.Reset()
                        End SyncLock
                    End If

                    ' Sends one stored observation per pass, and removes it only after the host
                    ' accepts it.
                    If Not m_TagBuffer.IsComplete Then

                        Dim TagIdx As Integer = 0

                        Dim TagObsToSend As TagObservation = Nothing

                        If m_TagBuffer.ReadNext(TagIdx, TagObsToSend) AndAlso _
                                        m_StationControl.SubmitTagObservation(TagObsToSend) Then

                            m_TagBuffer.RemoveObservation(TagIdx)
                            RaiseEvent TagObservationSent(Me, m_TagBuffer.Count)

                        End If

                    End If

                    ' Live tags go out only once the store is empty, so older stored observations
                    ' reach the host first.
                    If m_TagBuffer.IsComplete Then

                        Dim SendFailed As Boolean = False
                        Dim Idx As Integer = 0
                        Do While Not m_TagObsBlockingQueue.IsEmpty AndAlso _
                                 Not SendFailed AndAlso _
                                 Idx < DesiredTagsToSend

                            ' Peek before Dequeue keeps a failed observation at the head for the
                            ' next pass. The event reports the store count, not the queue count.
                            If m_StationControl.SubmitTagObservation(m_TagObsBlockingQueue.Peek()) Then
                                m_TagObsBlockingQueue.Dequeue()
                                RaiseEvent TagObservationSent(Me, m_TagBuffer.Count)
                                Idx += 1
                            Else
                                SendFailed = True
                            End If

                        Loop

                    End If

                    ' Live hook readings are sent while connected, until the queue is empty or a
                    ' send fails. Peek before Dequeue keeps a reading whose send fails.
                    Do While Not m_HookObsBlockingQueue.IsEmpty AndAlso _
                             m_StationControl.SubmitHookObservation(m_HookObsBlockingQueue.Peek())
                        m_HookObsBlockingQueue.Dequeue()
                    Loop

                ElseIf Not m_TagObsBlockingQueue.IsEmpty Then

                    ' While disconnected, one queued tag per pass moves to the disk store.
                    m_TagBuffer.AddObservation(m_TagObsBlockingQueue.Dequeue())
                    RaiseEvent TagObservationStored(Me, m_TagBuffer.Count)

                End If

                ' Example: while the database stays unavailable it is checked every minute, and
                ' the eleventh failure is logged with the next check 4 hours later. Any success is
                ' logged, with the next check 4 hours later.
                If (m_DatabaseLookup IsNot Nothing) And (Date.Now > NextHostDBCheckTimestamp) Then

                    If m_DatabaseLookup.IsAvailable Then
                        NextHostDBCheckTimestamp = Date.Now.AddHours(c_intHostDBLoggingThresholdHours)
                        Logger.LogMessage(Logger.LogLevel.MessageLevel, "Host database available after {0} failed checks, next check at {1}", m_HostDBFailedCheckCount.ToString(), NextHostDBCheckTimestamp.ToString())
                        m_HostDBFailedCheckCount = 0
                    Else
                        m_HostDBFailedCheckCount += 1
                        If m_HostDBFailedCheckCount > 10 Then
                            NextHostDBCheckTimestamp = Date.Now.AddHours(c_intHostDBLoggingThresholdHours)
                            Logger.LogMessage(Logger.LogLevel.MessageLevel, "Host database unavailable after {0} checks, next check at {1}", m_HostDBFailedCheckCount.ToString(), NextHostDBCheckTimestamp.ToString())
                            m_HostDBFailedCheckCount = 0
                        Else
                            NextHostDBCheckTimestamp = Date.Now.AddMinutes(1)
                        End If
                    End If

                End If

                If StopEvent.WaitOne(0, False) Then
                    ExitThread = True
                Else
                    Dim WaitTime_ms As Integer
                    ' Connected with an empty store, the worker waits 1000 ms; with stored tags it
                    ' does not wait, so the backlog drains quickly.
                    If m_StationControl.LastCallSucceeded Then
                        If m_TagBuffer.IsComplete Then
                            WaitTime_ms = 1000
                        Else
                            WaitTime_ms = 0
                        End If
                    Else
                        ' Waits the rest of the grace period: 30000 − 12000 elapsed = 18000 ms. An
                        ' overdue timer gives 0.
                        WaitTime_ms = CInt(m_MaxLostTCPLinkTime_ms - LostTCPLinkTimer.ElapsedMilliseconds)
                        If WaitTime_ms <= 0 Then
                            WaitTime_ms = 0
                        End If
                    End If

                    WaitHandlesIdx = WaitHandle.WaitAny(SignalledHandles, WaitTime_ms, False)

                    Select Case WaitHandlesIdx

                        Case 0 'Station status changed

                        Case 1 'TagObs queued

                        Case 2 'Restart requested
                            ExitThread = False

                        ' A timeout while connected resends the status as a keep-alive. A failure
                        ' marks the link down for the rest of this pass only, since the next pass
                        ' reads LastCallSucceeded again.
                        Case System.Threading.WaitHandle.WaitTimeout
                            If StationIsConnected Then
                                If Not m_StationControl.InvokeWithTimeout(ReplyTimeout, m_StationIsEnabled, m_StationIsRunning, m_ReaderOnLine) Then
                                    StationIsConnected = False
                                End If
                            End If

                        Case Else

                    End Select

                End If

            Catch ex As Exception

                ' Errors in one pass are logged and the loop carries on, so one failing call does
                ' not end the worker thread.
                Logger.LogMessage(Logger.LogLevel.ErrorLevel, "In {0} the Try-Catch thrown [{1}]", ex)

            End Try

        Loop Until ExitThread

        If m_StationControl.LastCallSucceeded Then
            m_StationControl.GetStationDetails()
        End If

        ' Readings still queued are moved to the local store, which sends them after the next start.
        Do While Not m_TagObsBlockingQueue.IsEmpty
            m_TagBuffer.AddObservation(m_TagObsBlockingQueue.Dequeue())
        Loop

        m_TagBuffer.Refresh()

    End Sub

    ''' <summary>
    ''' IsConnected carries the new link state. The counts in the two delegates below are the number
    ''' of observations in the local store.
    ''' </summary>
    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As HostControl, ByVal IsConnected As Boolean)
    Public Delegate Sub TagObservationSentDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)
    Public Delegate Sub TagObservationStoredDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)

End Class
End Namespace
