#Region " Imports "

Imports RenleTro.GalaxyTrack.Midalor.MelleLio
Imports ServiceProxies
Imports TagObservationStorage
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.Utility

Imports System.ComponentModel
Imports System.IO
Imports System.Threading


#End Region
Namespace RenleTro.GalaxyTrack.Midalor
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))> _
<CLSCompliant(False)> _
Partial Public Class HostControl
    Inherits ThreadManager


#Region " Properties "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Common application data path for all users
    ''' </summary>
    ''' <value>
    '''   Common application data path for all users
    ''' </value>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetCommonAppDataPath() As String
        ' Computed on the first call and reused for the rest of the process, so later changes to
        ' the company or product name are not picked up.
        Static sCommonAppDataPath As String = Nothing
        If (sCommonAppDataPath Is Nothing) Then
            sCommonAppDataPath = Environment.GetFolderPath( _
                Environment.SpecialFolder.CommonApplicationData)

            ' Append company and product name
            sCommonAppDataPath = Path.Combine(sCommonAppDataPath, _
                   My.Application.Info.CompanyName.Trim(Path.GetInvalidPathChars))
            ' Trim removes invalid path characters only from the ends of each name; any inside a
            ' name are left in place. Result: CommonApplicationData, then company, then product.
            sCommonAppDataPath = Path.Combine(sCommonAppDataPath, _
                   My.Application.Info.ProductName.Trim(Path.GetInvalidPathChars))
        End If
        Return sCommonAppDataPath
    End Function

#End Region
#Region " Enums / Delegates / Events "

    ''' <summary>
    '''   Connection status has changed
    ''' </summary>
    Public Event ConnectionStatusChanged _
        As HostControl.ConnectionStatusChangedDelegate

    ''' <summary>
    '''   A tag observation was reported to the host controller
    ''' </summary>
    ''' <remarks>
    '''   The backlog count passed along allows bar-graph displays
    '''   without polling
    ''' </remarks>
    Public Event TagObservationSent _
        As HostControl.TagObservationSentDelegate

    ''' <summary>
    '''   A tag observation was stored for later upload to the host controller
    ''' </summary>
    ''' <remarks>
    '''   The backlog count passed along allows bar-graph displays
    '''   without polling
    ''' </remarks>
    Public Event TagObservationStored _
        As HostControl.TagObservationStoredDelegate

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As HostControl, ByVal IsConnected As Boolean)
    Public Delegate Sub TagObservationSentDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)
    Public Delegate Sub TagObservationStoredDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)

    ''' <summary>
    ''' Bounds the in-memory queue. Once 1000 observations are waiting, LogTagObservation drops new
    ''' ones.
    ''' </summary>
    Private Const ReadBufferSize As Integer = 1000
    ''' <summary>
    ''' Wait between passes while connected with nothing stored. A status request, a new observation
    ''' or shutdown ends the wait early.
    ''' </summary>
    Const FileSendSleepTimeMs As Integer = 30000
    ''' <summary>
    ''' Minimum time between logon attempts while disconnected.
    ''' </summary>
    Const ConnectRetryTimeSpanMs As Integer = 5000

#End Region
#Region " Variables / Events "

    ''' <summary>
    ''' Time span between successive connection attempts
    ''' </summary>
    Private ConnectionTimeoutMs As Integer = ConnectRetryTimeSpanMs

    ' Data for sending tag observations
    Private mDataDir As String
    ''' <summary>
    ''' New observations are sent directly only while this store is empty; stored ones are always
    ''' sent first.
    ''' </summary>
    Private mFileHandler As TagObservationStore
    Private mClient As HostUriClient

    ' Queue used for accepting newly-observed tags and queueing them 
    ' for sending to the server
    Private mQueueIn As BlockingQueue(Of TagObservation)
    Private mServerLastContact As DateTime

    ''' <summary>
    ''' Set when ThreadMain starts. Before that, UpTime is measured from DateTime.MinValue.
    ''' </summary>
    Private mUpDownTimer As DateTime

    ''' <summary>
    ''' Serves as the lock for mLastStationStatus, as the flag that a status upload is pending, and
    ''' as the Status handle in ThreadMain's wait.
    ''' </summary>
    Private mLastReportedStatus As ManualResetEvent = New ManualResetEvent(False)
    ''' <summary>
    ''' The UpTime given here is overwritten before every send.
    ''' </summary>
    Private mLastStationStatus As StationStatus = New StationStatus(UpTime, False, False, False)

#End Region
#Region " Construction / Destruction "

    ''' <summary>
    '''   Create a new host control thread
    ''' </summary>
    Public Sub New(ByVal HostUri As Uri)

        ' This is an arbitrary limit on the number of tag observations
        ' held in memory
        mQueueIn = New BlockingQueue(Of TagObservation) _
            (ReadBufferSize)

        ' This will be on our thread
        mClient = New HostUriClient(HostUri)

        ' Get path, and create data dir (if not already exists)
        mDataDir = Path.GetFullPath( _
              Path.Combine(HostControl.GetCommonAppDataPath, "Data"))

        ' CreateDirectory also creates any missing company and product folders above Data.
        If (Not Directory.Exists(mDataDir)) Then
            Directory.CreateDirectory(mDataDir)
        End If

        ' Create the file handler to start inserting into the file queue
        mFileHandler = New TagObservationStore(mDataDir)
    End Sub

#End Region
#Region " Properties "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   True if and only if connected
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' Reflects only the result of the last host call; no call is made here.
            Return (mClient IsNot Nothing AndAlso mClient.LastCallSucceeded)
        End Get
    End Property

    ''' <summary>
    '''   Returns the current tag observation count waiting to be
    '''   processed.
    ''' </summary>
    ''' <value>
    '''   The number of tag observations currently waiting to be
    '''   sent to the host.
    ''' </value>
    Public ReadOnly Property TagObservationCount() As Integer
        Get
            ' Counts only observations in the store; those still in mQueueIn are not included.
            Return mFileHandler.CurrentCount()
        End Get
    End Property

    ''' <summary>
    '''   Gets the amount of time the thread has been running
    ''' </summary>
    Public ReadOnly Property UpTime() As TimeSpan
        Get
            ' DateTime.Now is local time, so a clock change shifts the reported uptime.
            Return DateTime.Now - mUpDownTimer
        End Get
    End Property

    ''' <summary>
    '''   Human readable name of device
    ''' </summary>
    ''' <value>
    '''   Human-readable name of device
    ''' </value>
    ''' <remarks>
    '''   Used for diagnostic purposes
    ''' </remarks>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "<Host connection control thread>"
        End Get
    End Property

#End Region
#Region " Methods -- Host Communication "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Given a customer number and serial number, returns whether 
    '''   those numbers have already been entered 
    ''' </summary>
    ''' <param name="CustomerNbr">The customer number</param>
    ''' <param name="SerialNumber">The serial number</param>
    ''' <param name="IsDuplicate">True if and only if information already posted</param>
    ''' <returns>True if and only if the host could reply</returns>
    ''' <remarks>
    '''   This is used to verify that a serial number can be entered -- 
    '''   there should be at most one entry for any customer / serial
    '''   number combination (with different inventory numbers being
    '''   used to track distinct assets).
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function IsSerialNumberDuplicate(ByVal CustomerNbr As String, _
                                            ByVal SerialNumber As String, _
                                            ByRef IsDuplicate As Boolean) As Boolean
        ' Runs on the caller's thread and calls the host directly, bypassing the upload queue and
        ' the store.
        Return mClient.IsSerialNumberDuplicate(CustomerNbr, SerialNumber, IsDuplicate)
    End Function

    ''' <summary>
    '''   Given a shop order, returns information on the Midalor
    '''   container that should be printed, if any
    ''' </summary>
    ''' <param name="ShopOrder">Lot # portion of shop order</param>
    ''' <returns>
    '''   The data type for the particular shop order.
    ''' </returns>
    ''' <remarks>
    '''   If an error occurs during the download (e.g. the order
    '''   does not exist on the host), then ErrorCode&lt;&gt;0
    ''' </remarks>
    Public Function GetSalesData(ByVal ShopOrder As String) As SalesDataReply
        ' Also runs on the caller's thread; nothing is queued or stored when the host cannot be
        ' reached.
        Return mClient.GetSalesData(ShopOrder)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Sets the station status so that it can be uploaded by the
    '''   server in a future synchronization pass
    ''' </summary>
    ''' <param name="IsEnabled">True if and only if station is enabled</param>
    ''' <param name="IsRunning">
    '''   True if and only if station is currently run-capable
    ''' </param>
    ''' <param name="ReaderOnLine">
    '''   True if and only if the reader is currently online
    ''' </param>
    ''' -----------------------------------------------------------------------------
    Public Sub SetStationStatus(ByVal IsEnabled As Boolean, _
                                ByVal IsRunning As Boolean, _
                                ByVal ReaderOnLine As Boolean)
        ' ThreadMain holds the same lock while it sends and resets. A change made here is
        ' therefore either included in that send or leaves the event set for the next pass.
        SyncLock mLastReportedStatus
            With mLastStationStatus
                .IsEnabled = IsEnabled
                .IsRunning = IsRunning
                .ReaderIsOnline = ReaderOnLine
            End With
            ' Also wakes ThreadMain's wait, so the status goes out on the next pass instead of
            ' after the full wait.
            mLastReportedStatus.Set()
        End SyncLock
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Used to log a tag observation for upload to a host
    ''' </summary>
    ''' <param name="TagObs">
    '''   Tag observation generated by the RFID interrogator
    ''' </param>
    ''' <remarks>
    '''   If the upload queue is full, the chances are that there is an
    '''   error in the interrogator thread or an unusually large amount
    '''   of traffic over a short time period. In this case, the new
    '''   observation is dropped and False is returned.
    ''' </remarks>
    Public Function LogTagObservation(ByVal TagObs As TagObservation) As Boolean
        ' The caller's object is cloned so the caller can reuse it after return. The clone still
        ' shares the parsed tag.
        If Not mQueueIn.IsFull Then
            mQueueIn.Enqueue(TagObs.Clone)
            Return True
        Else
            ' Yikes: the queue is full
            AppLogger.LogMsgUncond(LogLevel.Warning, _
               "Tag observations dropped from receive queue (backlog=" & _
               mQueueIn.Count.ToString, New Object() {})
            ' A dropped observation is neither queued nor stored; only the log entry records it.
            Return False
        End If
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Main thread of execution that deals with hosts.
    ''' </summary>
    ''' <remarks>
    '''   This thread is responsible for maintaining comm with the
    '''   server, as well as uploading new tag observations to the database and/or the
    '''   server.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub ThreadMain()

        ' Signal that we're running
        mUpDownTimer = DateTime.Now

        ' Get the current time
        mServerLastContact = DateTime.Now.Subtract( _
                                            New TimeSpan(0, 0, 10))

        ' Start our file handler
        mFileHandler.CreateAndOpen()

        ' Prep the wait handles
        Dim WaitHandles() As WaitHandle = New WaitHandle() _
                { _
                    mLastReportedStatus, _
                    mQueueIn.WaitDequeue(), _
                    Me.ShutdownEvent _
                }

        ' These are indices into the WaitObjects array
        Const Status As Integer = 0
        ' These must match the positions in WaitHandles. When several handles are signalled,
        ' WaitAny returns the lowest index, so a status request wins over a new observation and
        ' both win over shutdown.
        Const Dequeue As Integer = 1
        Const Shutdown As Integer = 2

        ' Run until shutdown
        Dim iResult As Integer = 0
        Dim ThreadComplete As Boolean = False
        Dim lastConnectionState As Boolean = False

        ' reconnect starts True so the first pass logs on at once. The stopwatch is not yet
        ' running and reads 0.
        Dim reconnectSW As New Stopwatch()
        Dim reconnect As Boolean = True

        Do
            Try

                ' Get the current connection status
                Dim currentConnectionState As Boolean = mClient.LastCallSucceeded
                If Not currentConnectionState Then
                    ' Example: a logon fails at 0 ms and the stopwatch restarts then. The next
                    ' logon is tried on the first pass after 5000 ms.
                    If reconnectSW.ElapsedMilliseconds > ConnectionTimeoutMs Then
                        reconnectSW.Reset()
                        reconnect = True
                    End If

                    If reconnect Then
                        ' Connect to the host
                        mClient.StationLogOn()
                        currentConnectionState = mClient.LastCallSucceeded

                        ' Restart the reconnect timer if it's not currently connected
                        If Not currentConnectionState Then
                            reconnectSW.Reset()
                            reconnectSW.Start()
                        End If

                        ' Cleared whether or not the logon succeeded, so further attempts are
                        ' paced only by the stopwatch.
                        reconnect = False
                    End If

                End If

                ' Acts only on a change, so the event is raised once per transition, on this
                ' thread. A slow handler delays uploads.
                If currentConnectionState <> lastConnectionState Then
                    ' On connecting, the status flag is set so the current station status reaches
                    ' the host in this same pass.
                    If currentConnectionState Then
                        ' Set status of synchronization to send
                        mLastReportedStatus.Set()
                    Else
                        ' After a drop, reconnect is already False, so the first new logon waits
                        ' the full ConnectionTimeoutMs.
                        reconnectSW.Reset()
                        reconnectSW.Start()
                    End If

                    RaiseEvent ConnectionStatusChanged(Me, currentConnectionState)
                    lastConnectionState = currentConnectionState
                End If
                ' Process if connected
                ' Note:  We do some interesting ping-pong alternation here:
                '        we want to go back-and-forth on the database and
                '        direct-sending so we can keep accepting new tag
                '        observations from the reader.
                If currentConnectionState Then
                    'work to do depending on the state
                    ' ########## Poll for status update ##########
                    If mLastReportedStatus.WaitOne(0, False) Then

                        ' The host call runs under the lock, so callers of SetStationStatus wait
                        ' for it to finish. Resetting inside the lock keeps a concurrent update
                        ' from being lost.
                        SyncLock mLastReportedStatus
                            mLastStationStatus.UpTime = UpTime
                            mClient.SetStationStatus(mLastStationStatus)
                            mLastReportedStatus.Reset()
                        End SyncLock
                    End If

                    ' ########## First, attempt to resend stored packets ########## 
                    If Not mFileHandler.IsEmpty() Then
                        Dim fileIndex As Integer = 0
                        Dim TagObs As TagObservation = Nothing
                        ' At most one stored observation is sent per pass, so new reads are still
                        ' accepted between sends.
                        If mFileHandler.TryReadNext(fileIndex, TagObs) Then
                            ' We have a read item -- TagObs is set before
                            ' returning from TryReadNext() as an OUT
                            ' parameter. It is *not* removed from the
                            ' database resident buffer.
                            ' The call to LogTagObservation() sends the
                            ' tag observation to the host
                            If mClient.LogTagObservation(TagObs) Then
                                ' We successfully sent a packet that was
                                ' on disk. So, *now* we can remove it
                                ' from the database
                                mFileHandler.RemoveObservation(fileIndex)
                                ' Passes the number of observations still in the store.
                                RaiseEvent TagObservationSent(Me, mFileHandler.CurrentCount())
                            End If
                        End If
                    End If

                    ' ########## Second, try to send newly-arrived tags ##########
                    ' Send newly-arrived tags (doing so by sending tags directly
                    ' to the server)
                    If mFileHandler.IsEmpty() _
                        AndAlso Not mQueueIn.IsEmpty Then

                        ' Only dequeue once the tag observation was sent
                        If mClient.LogTagObservation(mQueueIn.Peek) Then
                            ' We did, so dequeue
                            mQueueIn.Dequeue()
                            ' Only this thread removes items from mQueueIn, so the item dequeued
                            ' is the one that was peeked and sent. The count passed is the
                            ' store's, which is empty on this path.
                            RaiseEvent TagObservationSent(Me, mFileHandler.CurrentCount())
                        End If
                    End If
                Else
                    ' While disconnected, one observation per pass moves from memory to the store,
                    ' so the in-memory queue keeps draining although nothing is sent.
                    If Not mQueueIn.IsEmpty Then
                        ' We need to save the tag -- we cannot send it
                        mFileHandler.AddObservation(mQueueIn.Dequeue())
                        RaiseEvent TagObservationStored(Me, mFileHandler.CurrentCount())
                    End If
                End If

                ' ########## Third, check for thread exit ##########
                If (Me.ShutdownEvent.WaitOne(0, False)) Then
                    ThreadComplete = True
                Else
                    ' ########## Finally, sleep for a while ##########
                    ' 
                    ' When we sleep for a while, we want to wait on all
                    ' wait handles from the thread, including the dequeue
                    ' handle, the shutdown handle, etc....

                    ' Determine how long we want to sleep: briefly while
                    ' stored observations remain, longer when the buffer
                    ' is empty, and until the next connection attempt
                    ' when not connected.

                    Dim waitTime As Integer
                    ' Examples: 10 ms while stored observations remain, so the backlog drains
                    ' quickly; 30000 ms when idle; when disconnected, ConnectionTimeoutMs minus
                    ' elapsed time, e.g. 5000 - 1200 = 3800 ms, with a floor of 10 ms.
                    If mClient.LastCallSucceeded Then
                        If mFileHandler.IsEmpty() Then
                            waitTime = FileSendSleepTimeMs
                        Else
                            waitTime = 10
                        End If

                    Else
                        ' Connect again when allowed
                        waitTime = CInt(ConnectionTimeoutMs - reconnectSW.ElapsedMilliseconds)
                        If waitTime <= 0 Then
                            waitTime = 10
                        End If
                    End If

                    ' Wait
                    iResult = WaitHandle.WaitAny(WaitHandles, waitTime, False)

                    ' Process the wait results
                    Select Case iResult
                        Case Status
                            ' Status update (or file opening) was requested
                            ' Send it on the next pass through the command loop
                            Continue Do

                        Case Dequeue
                            ' New tag observation was available for the server
                            ' This will be handled on the next pass through 
                            ' the command loop
                            Continue Do

                        ' In a Do...Loop Until, Continue Do jumps to the Until test, so setting
                        ' ThreadComplete first ends the loop.
                        Case Shutdown
                            ' ServiceCallbackQueue shutdown
                            ThreadComplete = True
                            Continue Do

                        ' Timeouts double as a heartbeat. With a live connection and an empty
                        ' store, this sends the status about every 30 s.
                        Case System.Threading.WaitHandle.WaitTimeout
                            ' TIMEOUTS: refresh the station status on the host
                            If currentConnectionState Then
                                ' Under the same lock as SetStationStatus, so no half-updated
                                ' status is sent.
                                SyncLock mLastReportedStatus
                                    mLastStationStatus.UpTime = UpTime
                                    If Not mClient.SetStationStatus(mLastStationStatus) Then
                                        currentConnectionState = False
                                    End If
                                End SyncLock
                            End If

                        Case Else
                            ' An error has occured (this should never happen)
                            Continue Do

                    End Select
                End If
            Catch Ex As Exception
                ' If we get an exception, we log it and keep the thread running
                AppLogger.LogMsg(LogLevel.Error, _
                                 "Ignoring exception raised within HostQueryResponseThread: {0}", _
                                 New Object() {Ex})
            End Try
        Loop Until ThreadComplete

        ' Log off from the host
        If mClient.LastCallSucceeded Then
            ' Logs off only when the last call succeeded, so shutting down while disconnected
            ' makes no host call.
            mClient.StationLogOff()
        End If

        ' Close the data set
        mFileHandler.Close()

    End Sub

    Shared Sub New()
        ' Same license check as TagObservation; a failure makes HostControl unusable for the rest
        ' of the process.
        System.ComponentModel.LicenseManager.Validate(GetType(HostControl))
    End Sub

#End Region


End Class
End Namespace
