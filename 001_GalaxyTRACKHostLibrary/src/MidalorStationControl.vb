' Runs a worker thread for one station that applies queued tag observations and status updates,
' then passes tag observations and real status changes on to a data queue shared with other code.
' Callers on any thread post work through WsLogTagObservation or WsLogStationStatus into a private
' bounded queue, and ThreadMain drains it, with ProcessWsAction routing each item to
' OnTagObservation or OnStationStatusUpdate. Each status update is compared with the current
' status under a lock on mStnStatus, and only a change becomes a StationStatusEvent on the shared
' queue. If no work arrives within the wake-up interval, the thread marks the station offline.
Imports System.ComponentModel
Imports System.Threading

Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.GalaxyTrack.Midalor
Imports RenleTro.Utility

<Global.System.Runtime.Serialization.DataContractAttribute()>  _
Public Class StationControl
    Inherits ThreadManager

#Region "Constants"
    ''' <summary>
    ''' Capacity of the private work queue; once 10000 items are waiting, new posts are refused and
    ''' return False.
    ''' </summary>
    Const WS_DATA_QUEUE_SIZE As Integer = 10000
#End Region
#Region "Timing"
    ''' <summary>
    ''' If 45000 ms pass with no work queued and no shutdown, ThreadMain treats the station as
    ''' disconnected.
    ''' </summary>
    Protected Const WAKEUP_INTERVAL_MS As Integer = 45000
#End Region
#Region "Data Members"
    Protected mName As String
    Protected mStnConfig As StationMaster
    Protected mStnStatus As New StationStatus   'Current status
    ''' <summary>
    ''' Work posted from other threads, consumed only by ThreadMain.
    ''' </summary>
    Protected mWsDataQueue As BlockingQueue(Of WsAction)
    ''' <summary>
    ''' Shared with other code and may be Nothing, in which case events are dropped with a warning.
    ''' </summary>
    Protected mDataQueue As BlockingQueue(Of Object)              'Share Queue for handling reader events
#End Region
#Region "Ctors"
    ''' <summary>
    ''' The station starts offline but enabled, running and with its reader online; the name
    ''' becomes, for example, "Station[Dock1]" for a station named Dock1.
    ''' </summary>
    Public Sub New(ByVal StnConfig As StationMaster, ByVal DataQueue As BlockingQueue(Of Object))
        mStnConfig = StnConfig
        mDataQueue = DataQueue
        mName = "Station[" & StnConfig.Name & "]"

        mStnStatus.IsOnLine = False
        mStnStatus.IsEnabled = True
        mStnStatus.IsRunning = True
        mStnStatus.ReaderIsOnline = True

        ' Allocated here so the WaitDequeue handle exists before ThreadMain builds its wait array.
        mWsDataQueue = New BlockingQueue(Of WsAction)(WS_DATA_QUEUE_SIZE)

    End Sub
#End Region
#Region "Properties"
    Public ReadOnly Property StationName() As String
        Get
            Return mStnConfig.Name
        End Get
    End Property
    Public ReadOnly Property StnConfig() As StationMaster
        Get
            Return mStnConfig
        End Get
    End Property
    Public ReadOnly Property Status() As StationStatus
        Get
            Return mStnStatus
        End Get
    End Property
    Public Overrides ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

#End Region
#Region "Methods"
    ''' <summary>
    ''' Applies the status at once on the caller's thread, not in queue order with pending tag
    ''' observations.
    ''' </summary>
    Public Sub SetStationStatus(NewStatus As StationStatus)
        OnStationStatusUpdate(NewStatus)
    End Sub
    ''' <summary>
    ''' Replaces the configuration only; mName keeps the name it was built from in the constructor.
    ''' </summary>
    Public Sub UpdateStationConfig(StnConfig As StationMaster)
        mStnConfig = StnConfig
    End Sub
    ''' <summary>
    ''' Queues a copy of the tag observation for processing in the station thread.
    ''' </summary>
    ''' <param name="TagObs"></param>
    Public Function WsLogTagObservation(TagObs As TagObservation) As Boolean
        If Not mWsDataQueue.IsFull Then
            ' On a full queue nothing is queued, and the caller is told through the False return.
            mWsDataQueue.Enqueue(New WsAction(TagObs.Clone))
            Return True
        Else
            AppLogger.LogMsgUncond(LogLevel.Info, "WS Data Queue is full: " & mWsDataQueue.Count.ToString)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Queues the request to update the station status
    ''' </summary>
    ''' <param name="newStatus"></param>
    ''' <returns></returns>
    Public Function WsLogStationStatus(newStatus As StationStatus) As Boolean
        If Not mWsDataQueue.IsFull Then
            ' The status object itself is queued, so it is applied later on the station thread in
            ' order with earlier tag observations.
            mWsDataQueue.Enqueue(New WsAction(newStatus))
            Return True
        Else
            AppLogger.LogMsgUncond(LogLevel.Info, "WS Data Queue is full: " & mWsDataQueue.Count.ToString)
            Return False
        End If
    End Function
#End Region
    Protected Overrides Sub ThreadMain()

        ' Index 0 is shutdown and the last index is the work queue, matching the Select Case
        ' below.
        Dim WaitHandles() As WaitHandle = New WaitHandle() {ShutdownEvent, _
                                                            mWsDataQueue.WaitDequeue}
        Dim Complete As Boolean = False
        Dim Index As Integer

        Do
            Try

                ' The queue is drained before the shutdown check, so work queued before shutdown
                ' is still processed.
                While Not mWsDataQueue.IsEmpty
                    ProcessWsAction(mWsDataQueue.Dequeue)
                End While

                If ShutdownEvent.WaitOne(0, False) Then
                    Complete = True
                Else
                    ' A wait that ends on new work or shutdown does nothing more here; the loop
                    ' repeats, drains again and then rechecks shutdown at the top.
                    Index = WaitHandle.WaitAny(WaitHandles, WAKEUP_INTERVAL_MS, False)
                    Select Case Index
                        Case 0 ' Shutdown
                        Case WaitHandle.WaitTimeout ' Wake up interval elapsed
                            ' A timeout means no work for the whole interval, so the station is
                            ' set offline.
                            mStnComm_ConnectionClosed()
                        Case WaitHandles.Length - 1 ' WsData Enqueued
                    End Select
                End If
            Catch E As Exception
                ' Exceptions are logged and the loop carries on, so a single bad item does not
                ' stop the thread.
                AppLogger.LogMsg(LogLevel.Unexpected, "Exception in StationMgr thread: {0}", E)
            End Try

        Loop Until Complete

    End Sub

    Protected Sub mStnComm_ConnectionClosed()
        Dim Status As New StationStatus

        ' Held with the update below, so a status set by a caller meanwhile is not overwritten.
        SyncLock mStnStatus
            ' Starts from the current status so that only IsOnLine differs; SyncLock is reentrant,
            ' so the nested lock in OnStationStatusUpdate on this thread does not block.
            Status.Copy(mStnStatus)
            Status.IsOnLine = False
            OnStationStatusUpdate(Status)
        End SyncLock

    End Sub
    Protected Sub ProcessWsAction(Act As WsAction)
        ' Each WsAction is built with only one of the two fields set, so only one branch runs.
        If Act.TagObs IsNot Nothing Then OnTagObservation(Act.TagObs)
        If Act.StnStatus IsNot Nothing Then OnStationStatusUpdate(Act.StnStatus)
    End Sub
    Protected Sub OnStationStatusUpdate(NewStnStatus As StationStatus)
        Dim StatusEvent As StationStatusEvent

        ' A Nothing status is ignored instead of clearing the current one.
        If NewStnStatus Is Nothing Then Exit Sub

        ' SetStationStatus calls this from the caller's thread, and the station thread calls it too.
        SyncLock mStnStatus
            ' Built before the copy below overwrites mStnStatus, so the event is given the status
            ' as it was before this update.
            StatusEvent = New StationStatusEvent(mStnConfig, mStnStatus, NewStnStatus)

            mStnStatus.Copy(NewStnStatus)
            ' The new status is stored even when nothing changed, but only a change is sent on as
            ' an event.
            If StatusEvent.AnyStateChanges Then
                OnStationStatusChanged(StatusEvent)
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' When the station status has changed the status event is queued
    ''' to the shared data queue.
    ''' </summary>
    ''' <param name="StnStatusEvent"></param>
    ''' <remarks></remarks>
    Protected Sub OnStationStatusChanged(StnStatusEvent As StationStatusEvent)

        If StnStatusEvent Is Nothing Then Exit Sub
        ''Log info and just exit.
        If mDataQueue IsNot Nothing Then
            ' When TryEnqueue returns False the event is dropped after a warning; nothing retries
            ' it.
            If Not mDataQueue.TryEnqueue(StnStatusEvent) Then
                AppLogger.LogMsg(LogLevel.Warning, "Unable to queue the station status event to the data queue - Queue is at capacity/blocked")
            End If
        Else
            AppLogger.LogMsg(LogLevel.Warning, "W.S. Data Queue was not defined -- check config")
        End If

    End Sub
    Protected Sub OnTagObservation(TagObs As TagObservation)

        If TagObs Is Nothing Then Exit Sub
        ''Log info and just exit.
        If mDataQueue IsNot Nothing Then
            ' Tag observations share this queue with StationStatusEvent objects, which is why it
            ' holds Object.
            If Not mDataQueue.TryEnqueue(TagObs) Then
                AppLogger.LogMsg(LogLevel.Warning, "Unable to queue the station status event to the data queue - Queue is at capacity/blocked{0}", TagObs)
            End If
        Else
            AppLogger.LogMsg(LogLevel.Warning, "W.S. Data Queue was not defined -- check config{0}", TagObs)
        End If

    End Sub


#Region "Sub Types"
    ''' <summary>
    ''' Work item for the private queue; exactly one field is set, and ProcessWsAction dispatches on
    ''' which one is not Nothing.
    ''' </summary>
    Public Class WsAction
        Public TagObs As TagObservation
        Public StnStatus As StationStatus

        Public Sub New(TagObs As TagObservation)
            Me.TagObs = TagObs
            StnStatus = Nothing
        End Sub
        Public Sub New(StnStatus As StationStatus)
            TagObs = Nothing
            Me.StnStatus = StnStatus
        End Sub

    End Class
#End Region

End Class
