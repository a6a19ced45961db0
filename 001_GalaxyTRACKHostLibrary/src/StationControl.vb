Imports RenleTro.Utility
Imports NA = RenleTro
Imports RenleTro.Logger
Imports RenleTro.GalaxyTRACK.AIM
Imports System.Runtime.Serialization

''' <summary>
''' One worker per station. Web-service calls only queue actions. ThreadMain applies them on the
''' worker thread and forwards the resulting events to the shared DataQueue.
''' </summary>
<DataContract()> _
Public Class StationControl
   Inherits RenleTro.Threading.ThreadManager

   ' This class is the Observer. It acts on received events and requests from the Web Service class.

   ' The Blocking Collection is used to track changes to the Observations and queue them
   ' for processing.

   ' **** Wake-up timer is currently set for 45 seconds.
   Private Const TICKS_PER_MS As Integer = 10000
   ''' <summary>
   ''' If neither queue receives anything for this long, the station is marked off-line. Each
   ''' further 45 s of silence repeats that update.
   ''' </summary>
   Protected Const WAKEUP_INTERVAL_MS As Integer = 45 * 1000

   Protected mName As String
   Protected mStnConfig As StationConfig
   Protected mStnStatus As New StationStatus
   Protected mWsDataQueue As BlockingQueue(Of WsAction)
   Protected mWsHookQueue As BlockingQueue(Of WsHookAction)
   Protected mDataQueue As RenleTro.Utility.BlockingQueue(Of Object)

   Public Sub New(ByVal StnConfig As StationConfig, ByVal DataQueue As RenleTro.Utility.BlockingQueue(Of Object))
      mStnConfig = StnConfig
      mDataQueue = DataQueue
      ' Name is fixed here, and UpdateStationConfig does not change it.
      mName = Str.Prefix("Station", StnConfig.Name)
      ' The station counts as fully on-line until a status update or a wake-up timeout says
      ' otherwise.
      mStnStatus.IsOnLine = True
      mStnStatus.IsEnabled = True
      mStnStatus.IsRunning = True
      mStnStatus.ReaderIsOnLine = True
      ' Each listener queue holds at most 1000 pending actions. Beyond that, the Ws methods reject
      ' new reports.
      mWsDataQueue = New BlockingQueue(Of WsAction)(1000)
      mWsHookQueue = New BlockingQueue(Of WsHookAction)(1000)
   End Sub

   Public ReadOnly Property StationName() As String
      Get
         Return mStnConfig.Name
      End Get
   End Property

   Public ReadOnly Property StnConfig() As StationConfig
      Get
         Return mStnConfig
      End Get
   End Property

   Public ReadOnly Property Status() As StationStatus
      Get
         ' Returns the live instance, which OnStationStatusUpdate overwrites in place from the
         ' worker thread.
         Return mStnStatus
      End Get
   End Property

   Public Overrides ReadOnly Property Name() As String
      Get
         Return mName
      End Get
   End Property

   Public Sub SetStationStatus(ByVal NewStatus As StationStatus)
      ' This shared variant acts on the original routine to pass a Station Status
      ' object as a parameter. This allows for generic interface access that is 
      ' independent of the form data management.
      OnStationStatusUpdate(NewStatus)
   End Sub

   Public Sub UpdateStationConfig(ByVal StnConfig As StationConfig)
      ' Only status events raised after this call use the new settings.
      mStnConfig = StnConfig
   End Sub

   ''' <summary>
   ''' Returns False and logs a warning when the listener queue is full. The report is then dropped,
   ''' not retried.
   ''' </summary>
   Public Function WsLogTagObservation(ByVal TagObs As TagObservation) As Boolean
      If Not mWsDataQueue.IsFull Then
         ' Queues the object returned by Copy, not the caller's instance.
         mWsDataQueue.Add(New WsAction(TagObs.Copy))
         Return True

      Else
         Log.Write(LogLevel.Warning, Str.Prefix("Listener queue is full. Event rejected. Count", mWsDataQueue.Count.ToString))
         Return False
      End If
   End Function

   Public Function WsLogHookObservation(ByVal HookObs As HookObservation) As Boolean
      If Not mWsHookQueue.IsFull Then
         mWsHookQueue.Add(New WsHookAction(HookObs.Copy))
         Return True

      Else
         Log.Write(LogLevel.Warning, Str.Prefix("Listener queue is full. Event rejected. Count", mWsHookQueue.Count.ToString))
         Return False
      End If
   End Function

   Public Function WsLogStationStatus(ByVal newStatus As StationStatus) As Boolean
      If Not mWsDataQueue.IsFull Then
         mWsDataQueue.Add(New WsAction(newStatus))
         Return True

      Else
         Log.Write(LogLevel.Warning, Str.Prefix("Listener queue is full. Event rejected. Count", mWsDataQueue.Count.ToString))
         Return False
      End If
   End Function

   Protected Overrides Sub ThreadMain()
      ' This thread sorts the received data into status, tag observations and controls
      Dim WaitHandles() As System.Threading.WaitHandle = _
         {Me, _
          mWsDataQueue.WaitEvent, _
          mWsHookQueue.WaitEvent}
      Dim ThreadDone As Boolean = False

      ' The wait set is this thread manager's own handle, signalled for shutdown, followed by the
      ' two queue events. Both queues are drained before the shutdown check, so actions already
      ' queued are still forwarded.
      Do
         ' An exception abandons only the current pass. The loop runs again and carries on
         ' draining.
         Try
            ' Process all incoming web-service actions.
            Do Until mWsDataQueue.IsEmpty
               ProcessWsAction(mWsDataQueue.Take)
            Loop

            Do Until mWsHookQueue.IsEmpty
               ProcessWsHookAction(mWsHookQueue.Take)
            Loop

            ' A zero timeout polls the shutdown signal without blocking.
            If CType(Me, System.Threading.WaitHandle).WaitOne(0, False) Then
               ' Shutdown thread.
               ThreadDone = True

            Else
               ' A timeout means neither queue nor shutdown was signalled for the whole interval.
               If System.Threading.WaitHandle.WaitAny(WaitHandles, WAKEUP_INTERVAL_MS, False) = System.Threading.WaitHandle.WaitTimeout Then
                  ' If the time interval expires without an event, treat the connection as closed.
                  mStnComm_ConnectionClosed()
               End If
            End If

         Catch ex As Exception
            ' Abnormal exception, log reason and continue.
            Log.Write(LogLevel.Error, "Unexpected exception: {0}", ex)
         End Try
      Loop While Not ThreadDone
   End Sub

   Protected Sub mStnComm_ConnectionClosed()
      ' This routine updates the tables when a communication drop occurs.

      ' First update the communication status.
      Dim NewStnStatus As StationStatus = New StationStatus
      ' Starting from a copy keeps every other status flag as it was and changes only IsOnLine.
      NewStnStatus.Copy(mStnStatus)
      NewStnStatus.IsOnLine = False
      OnStationStatusUpdate(NewStnStatus)
   End Sub

   '*************************************************************************************
   ' The following routines are used to manage Station and Archive status changes
   '
   Protected Sub ProcessWsAction(ByVal Act As WsAction)
      If Act.TagObs IsNot Nothing Then
         OnTagObservation(Act.TagObs)
      End If
      If Act.StnStatus IsNot Nothing Then
         OnStationStatusUpdate(Act.StnStatus)
      End If
   End Sub

   Protected Sub ProcessWsHookAction(ByVal HookAct As WsHookAction)
      If HookAct.HookObs IsNot Nothing Then
         OnHookObservation(HookAct.HookObs)
      End If
      If HookAct.StnStatus IsNot Nothing Then
         OnStationStatusUpdate(HookAct.StnStatus)
      End If
   End Sub

   Protected Sub OnStationStatusUpdate(ByVal NewStnStatus As StationStatus)
      If NewStnStatus IsNot Nothing Then
         ' Copy and log all events to the Log Holding File / Data Collection Queue.
         Dim StnStatusEvent As StationStatusEvent = New StationStatusEvent(mStnConfig, mStnStatus, NewStnStatus)
         ' The event above must be built before this copy, because it compares the stored status
         ' with the new one. Copying into the existing instance lets holders of the Status object
         ' see the change.
         mStnStatus.Copy(NewStnStatus)
         If StnStatusEvent.IsPresent Then
            OnStationStatusChanged(StnStatusEvent)
         End If
      End If
   End Sub

   Protected Sub OnStationStatusChanged(ByVal StnStatusEvent As StationStatusEvent)
      If StnStatusEvent IsNot Nothing Then
         If mDataQueue IsNot Nothing Then
            ' When the shared queue is full, the event is dropped after a warning.
            If Not mDataQueue.Add(StnStatusEvent) Then
               Log.Write(LogLevel.Warning, "Log queue is full. Event rejected.")
               Return
            End If
         Else
            Log.Write(LogLevel.Warning, "Log List not defined.")
         End If
      End If
   End Sub

   '*************************************************************************************
   ' The following routines are used to manage the arriving events and the logging thread
   ' All TAG tag observation processing is performed on a background thread to AVOID GUI lockups!
   '
   Protected Sub OnTagObservation(ByVal TagObs As TagObservation)
      If TagObs IsNot Nothing Then
         If mDataQueue IsNot Nothing Then
            ' Place the Tag Observation on the log holding queue.
            If Not mDataQueue.Add(TagObs) Then
               Log.Write(LogLevel.Warning, "Log queue is full. Tag Observation rejected.",
                                           TagObs)
               Return
            End If
         Else
            Log.Write(LogLevel.Warning, "Log List not defined.", TagObs)
         End If
      End If
   End Sub

   Protected Sub OnHookObservation(ByVal HookObs As HookObservation)
      If HookObs IsNot Nothing Then
         If mDataQueue IsNot Nothing Then
            ' Place the Hook Observation on the log holding queue.
            If Not mDataQueue.Add(HookObs) Then
               Log.Write(LogLevel.Warning, "Log queue is full. Hook Observation rejected.",
                                           HookObs)
               Return
            End If
         Else
            Log.Write(LogLevel.Warning, "Log List not defined.", HookObs)
         End If
      End If
   End Sub

   '*************************************************************************************
   ' Web-service Action Classes
   '
   Public Class WsAction
      ''' <summary>
      ''' Each constructor sets exactly one field, although ProcessWsAction would handle both if
      ''' both were set.
      ''' </summary>
      Public TagObs As TagObservation
      Public StnStatus As StationStatus
      Public Sub New(ByVal TagObs As TagObservation)
         Me.TagObs = TagObs
         Me.StnStatus = Nothing
      End Sub
      Public Sub New(ByVal StnStatus As StationStatus)
         Me.TagObs = Nothing
         Me.StnStatus = StnStatus
      End Sub
   End Class
   Public Class WsHookAction
      Public HookObs As HookObservation
      Public StnStatus As StationStatus
      Public Sub New(ByVal HookObs As HookObservation)
         Me.HookObs = HookObs
         Me.StnStatus = Nothing
      End Sub
      Public Sub New(ByVal StnStatus As StationStatus)
         Me.HookObs = Nothing
         Me.StnStatus = StnStatus
      End Sub
   End Class
End Class
