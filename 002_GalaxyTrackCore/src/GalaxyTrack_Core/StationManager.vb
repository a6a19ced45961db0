Imports System.Net
Imports System.Threading
Imports System.Timers
Imports GalaxyTrackHostLibrary
Imports Localization
Imports RenleTro.GalaxyTrack.Midalor
Imports RenleTro.Logger
Imports RenleTro.Threading

Namespace GalaxyTrack_Core
''' <summary>
''' Keeps mStnInfoList in step with the station table, matching stations only by IP address text,
''' and raises StationChanged for creation, info updates, removal and status changes. Reloads and
''' idle checks run on the manager thread, signalled through manual reset events.
''' </summary>
Public Class StationManager
    Inherits ThreadManager

#Region "Station Info Object Management Methods"

    Private Const STATION_TIMEOUT_MS As Integer = 50000
    ''' <summary>
    ''' An online station whose last transaction is 45 s old or older is marked offline. The check
    ''' runs every 15 s, so a silent station goes offline between about 45 and 60 s after its last
    ''' transaction.
    ''' </summary>
    Private Const IDLE_TIMEOUT_MS As Integer = 45000

    Public Event StationChanged As StationChangedDelegate

    ''' <summary>
    '''  Returns list of Station Info Object of all the stations current registerd with Galaxy Track
    ''' </summary>
    Public Function GetStationList() As List(Of StationInfo)
        ' A new list is returned, so callers can change it without touching the manager's list.
        ' The StationInfo items are the same objects the manager updates.
        Dim list = New List(Of StationInfo)
        SyncLock (mStnInfoList)
            list.AddRange(mStnInfoList)
        End SyncLock
        Return list
    End Function

#End Region

#Region "Station Info Object Manipulation Threading and Queueing "

    ''' <summary>
    ''' Sets the event to update Station objects from the Station Master Table in Galaxy Track
    ''' </summary>
    Public Sub UpdateStationList()
        ' This only signals the event. Several calls made before the thread wakes lead to a single
        ' reload in ResetAllStations.
        mUpdateStationList.Set()
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return Messages.GetString(8586)
        End Get
    End Property

    Protected Overrides Sub ThreadMain()

        Dim fShutdown As Boolean = False
        ' Initialization is retried every 10 s until it succeeds or shutdown is signalled.
        ' InitManager fails while the database returns no stations.
        While Not mInitialized And Not fShutdown

            ' Turn the Manager on
            mInitialized = InitManager()
            If (Not mInitialized) Then
                ' Were being initialized so sleep for 10 seconds or after we have been asked to shut down
                If ShutdownEvent.WaitOne(10000, False) Then
                    fShutdown = True

                End If
            End If
        End While


        ' The zero-timeout checks below set the priority: a list reload goes before an idle check,
        ' and shutdown is seen only when neither is pending.
        Dim htWaitArr As WaitHandle() = {mUpdateStationList, mCheckForIdleStationsEvent, ShutdownEvent}

        While (Not fShutdown)

            If mUpdateStationList.WaitOne(0, False) Then
                ' The event is reset before the work runs, so a request set during the reload,
                ' such as one from a handler that did not find its station, is kept for the next
                ' pass.
                mUpdateStationList.Reset()
                ResetAllStations()
            ElseIf mCheckForIdleStationsEvent.WaitOne(0, False) Then
                mCheckForIdleStationsEvent.Reset()
                CheckForIdleStations()
            Else

                If ShutdownEvent.WaitOne(0, False) Then
                    fShutdown = True
                    Exit While
                End If

                ' WaitAny does not clear manual reset events. The next pass through the loop finds
                ' the one that is set.
                WaitHandle.WaitAny(htWaitArr)


            End If
        End While
        ' This is also reached when shutdown arrives before initialization has succeeded.
        ShutdownManager()
    End Sub

    Protected Function InitManager() As Boolean
        AppLogger.LogMsgUncond(LogLevel.Info, Messages.GetString(8618))

        ' Attempt to initialize all stations and exit false if initialize all stations fails
        If Not (InitializeAllStations()) Then
            ' Handlers and the timer are attached only after stations load, so a failed attempt
            ' leaves nothing subscribed for the retry to add twice.
            Return False
        End If


        ' Add the even handlers
        AddHandler GalaxyTrackData.ClientStatusUpdate, AddressOf ClientStatusChanged
        AddHandler GalaxyTrackData.ClientTransactionReceived, AddressOf ClientTransactionReceived
        AddHandler GalaxyTrackData.ClientConnectionChanged, AddressOf ClientLoggedOnOff

        ' Initialize the idleness timer
        mCheckForIdleStationsTimer = New System.Timers.Timer(15000)
        mCheckForIdleStationsTimer.AutoReset = True
        mCheckForIdleStationsTimer.Enabled = True
        ' Elapsed only sets the event, so the idle check itself runs on the manager thread.
        AddHandler mCheckForIdleStationsTimer.Elapsed, AddressOf CheckForIdleStationsTimer_Elapsed


        Return True

    End Function

    Protected Sub ShutdownManager()

        ' Set locals so we know we are no longer initialized
        mShutdownInProgress = True

        ' Remove the even handlers
        RemoveHandler GalaxyTrackData.ClientStatusUpdate, AddressOf ClientStatusChanged
        RemoveHandler GalaxyTrackData.ClientTransactionReceived, AddressOf ClientTransactionReceived
        RemoveHandler GalaxyTrackData.ClientConnectionChanged, AddressOf ClientLoggedOnOff
        If mCheckForIdleStationsTimer IsNot Nothing Then mCheckForIdleStationsTimer.Dispose()

        CloseAllStations()
        RemoveAllStations()

        AppLogger.LogMsgUncond(LogLevel.Info, Messages.GetString(8670))
    End Sub

#End Region

#Region "Station Info And Station Manipulation Methods "


    ''' <summary>
    ''' Retrieves all Station Master objects in the Galaxy Track database and creates an instance of each one
    ''' </summary>
    Protected Function InitializeAllStations() As Boolean
        ' Returns False when no stations load or the load throws, and ThreadMain then retries. The
        ' list is replaced only when stations exist, and Created is raised for each one.
        InitializeAllStations = False
        Try

            ' retrieve a list of all Station Masters (current stations) from the database
            Dim StnMastList As List(Of StationMaster) = Nothing
            ' If StnMastList is still Nothing after this call, the Count check throws and the
            ' catch returns False.
            GalaxyTrackData.TryLoadStations(StnMastList)
            ' If there where no stations then exit
            If (StnMastList.Count > 0) Then
                ' create a new station collection and send a created message for each station
                mStnInfoList = New List(Of StationInfo)
                For Each stnMast As StationMaster In StnMastList
                    ' add the new station to the station list and fire the Station Created Event
                    Dim stnInfo As New StationInfo(stnMast)
                    mStnInfoList.Add(stnInfo)
                    RaiseEvent StationChanged(StationEventType.Created, stnInfo)
                Next
                InitializeAllStations = True
            Else
                InitializeAllStations = False
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, Messages.GetString(8732), ex)
            InitializeAllStations = False
        End Try
    End Function

    ''' <summary>
    ''' Resets and update all Station information from the Station Master Table in Galaxy Track 
    ''' </summary>
    Protected Sub ResetAllStations()

        Try

            ' There are three passes under the lock: update stations whose IP is still present,
            ' drop those that are gone, then add new ones. A changed IP therefore shows up as a
            ' Removed plus a Created. Listeners run while the lock is held.
            SyncLock (mStnInfoList)

                ' get a list of stations from the database
                Dim StnMastList As List(Of StationMaster) = Nothing
                GalaxyTrackData.TryLoadStations(StnMastList)
                ' Initialize a place holder for any deleted stations
                Dim DeletedStations As New List(Of StationInfo)

                ' loop through all station info object in collection and see if they still exist in the database
                For Each stnInfo In mStnInfoList
                    ' initialize the exists flag - we have not found the station yet
                    Dim fExists As Boolean = False
                    For Each stnMast In StnMastList
                        '  If the IPAddress matches then the station has not been deleted
                        If (stnMast.IPAddress = stnInfo.StnMaster.IPAddress) Then
                            ' The existing StationInfo keeps its own master object, and only the
                            ' name, description and alias are copied into it.
                            If stnMast <> stnInfo.StnMaster Then
                                ' update the station info object
                                stnInfo.StnMaster.Name = stnMast.Name
                                stnInfo.StnMaster.Description = stnMast.Description
                                stnInfo.StnMaster.StationAlias = stnMast.StationAlias
                                ' Notify the listeners on the station changed event about the station update
                                RaiseEvent StationChanged(StationEventType.InfoUpdate, stnInfo)
                            End If
                            fExists = True
                            ' The first IP match wins.
                            Exit For
                        End If
                    Next
                    ' If we did not match, the station must no longer exist
                    If Not (fExists) Then
                        ' add the station to the list of deleted stations
                        DeletedStations.Add(stnInfo)
                    End If
                Next
                ' remove all the deleted stations from the existing station collection and fire they station deleted events 
                For Each stnInfo In DeletedStations
                    ' remove the station and send the station deleted message
                    mStnInfoList.Remove(stnInfo)
                    ' Stations are removed after the scan, because removing from a List while For
                    ' Each walks it throws InvalidOperationException.
                    RaiseEvent StationChanged(StationEventType.Removed, stnInfo)
                Next
                ' Check if a new station has been created, then create and fire the station created event for any such stations
                For Each stnMast As StationMaster In StnMastList
                    ' initialize the exists flag = we cannot find any new stations yet
                    Dim fExists As Boolean = False
                    ' loop through all station info objects and see if one exists from the current station master currently being checked
                    For Each stnInfo In mStnInfoList
                        If (stnMast.IPAddress = stnInfo.StnMaster.IPAddress) Then
                            fExists = True
                            Exit For
                        End If
                    Next
                    ' if the station master does not currently have a station info object then we have a new station info object
                    If Not (fExists) Then
                        ' create the new station info object and fire the station created event
                        Dim stnInf As New StationInfo(stnMast)
                        mStnInfoList.Add(stnInf)
                        RaiseEvent StationChanged(StationEventType.Created, stnInf)
                    End If
                Next
            End SyncLock

        Catch ex As Exception
            ' Changes and events made before an exception stay in place. The next reload repeats
            ' the whole comparison.
            AppLogger.LogMsg(LogLevel.Error, Messages.GetString(8846), ex)
        End Try

    End Sub

    ''' <summary>
    ''' Closes all the stations managed by the Station Manager
    ''' </summary>
    Protected Sub CloseAllStations()

        Try
            SyncLock (mStnInfoList)
                ' Closing a station here only logs its name.
                For Each stnInfo In mStnInfoList
                    AppLogger.LogMsg(LogLevel.Info, Messages.GetString(8950), stnInfo.StnMaster.Name)
                Next
            End SyncLock
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, Messages.GetString(9042), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Close/Shutdown all the systems stations and remove/delete all station objects 
    ''' </summary>
    Protected Sub RemoveAllStations()
        SyncLock (mStnInfoList)
            While mStnInfoList.Count > 0
                ' Removed is raised while the station is still at index 0, so listeners still see
                ' it in the list.
                RaiseEvent StationChanged(StationEventType.Removed, mStnInfoList(0))
                mStnInfoList.RemoveAt(0)
            End While
        End SyncLock
    End Sub

    Protected Overloads Function LookupStationByIPAddress(ByVal IPAdrs As String) As StationInfo
        '  Note:  If you are going to lock two object they must always be locked in the same order to avoid a deadlock
        Try
            'Validate the IP address 
            Try
                ' The text is put into IPAddress's canonical form before comparing. Text that
                ' cannot be parsed becomes the text of IPAddress.None. Stored addresses are
                ' compared as they are, so they only match if they are held in that same form.
                IPAdrs = IPAddress.Parse(IPAdrs).ToString()
            Catch ex As Exception
                IPAdrs = IPAddress.None.ToString()
            End Try

            'Lock the list so it can not be changed while we are looking for the correct station
            SyncLock (mStnInfoList)
                For Each stnInfo In mStnInfoList
                    If stnInfo.StnMaster.IPAddress = IPAdrs Then
                        ' Returning from inside SyncLock releases the lock.
                        Return stnInfo
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, Messages.GetString(9146), ex)
        End Try
        ' Nothing means either the station was not found or an error was logged.
        Return Nothing
    End Function

    Protected Sub OnStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)
        If (StnStatusEvent IsNot Nothing) Then

            Try
                ' Look up the station info object
                Dim stnInfo = LookupStationByIPAddress(StnStatusEvent.StnConfig.IPAddress)
                If stnInfo IsNot Nothing Then
                    ' update the station info object status and log the changes
                    stnInfo.StnStatus = StnStatusEvent.NewStatus
                    LogStationStatusEvent(StnStatusEvent)
                    ' Raised when any of enabled, running or reader state changed.
                    ' ConnectionStateUpdate may follow for the same event.
                    If Not (StnStatusEvent.IsEnabledChanged = False And StnStatusEvent.IsRunningChanged = False And _
                       StnStatusEvent.ReaderOnLineChanged = False) Then
                        RaiseEvent StationChanged(StationEventType.StateUpdate, stnInfo)
                    End If
                    ' notify the listeners if the station online status has changed
                    If StnStatusEvent.IsOnLineChanged Then
                        RaiseEvent StationChanged(StationEventType.ConnectionStateUpdate, stnInfo)
                    End If
                End If
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, Messages.GetString(9266), ex)
            End Try

        End If
    End Sub

    Protected Sub CheckForIdleStations()

        Try
            ' the absolute idle time is the time we consider the connection Dead
            Dim dtIdleTimeout As DateTime = DateTime.Now.AddMilliseconds(-IDLE_TIMEOUT_MS)
            ' lock the station list so it can no be update while checking for idle stations
            SyncLock (mStnInfoList)
                For Each stnInfo In mStnInfoList
                    ' check if the station connection should be considered idle (hasn't been talking to us over tcp/ip)
                    If stnInfo.IsOnLine Then
                        If (stnInfo.LastTxTime.CompareTo(dtIdleTimeout) <= 0) Then
                            ' The station did not make contact with us in the required time
                            ' set the status to on line = false = channel not connected
                            Dim StnStatus = New StationStatus()
                            ' A copy is used so the current status can be compared with the new
                            ' one, and only IsOnLine differs.
                            StnStatus.Copy(stnInfo.StnStatus)
                            StnStatus.IsOnLine = False
                            ' update the station object onstatuschange    
                            OnStationStatusUpdate(stnInfo, StnStatus)
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, Messages.GetString(8846), ex)
        End Try
    End Sub

    Protected Sub LogStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)

        Dim msg As String

        ' One info entry is logged for each flag that changed, so a single event can produce
        ' several entries.
        If StnStatusEvent.IsOnLineChanged Then
            If (StnStatusEvent.NewStatus.IsOnLine) Then
                msg = String.Format(Messages.GetString(9378), StnStatusEvent.StnConfig.Name)
            Else
                msg = String.Format(Messages.GetString(9454), StnStatusEvent.StnConfig.Name)
            End If
            AppLogger.LogMsg(LogLevel.Info, msg)
        End If
        If StnStatusEvent.IsEnabledChanged Then
            If (StnStatusEvent.NewStatus.IsEnabled) Then
                msg = String.Format(Messages.GetString(9532), StnStatusEvent.StnConfig.Name)
            Else
                msg = String.Format(Messages.GetString(9608), StnStatusEvent.StnConfig.Name)
            End If
            AppLogger.LogMsg(LogLevel.Info, msg)
        End If
        If StnStatusEvent.IsRunningChanged Then
            If (StnStatusEvent.NewStatus.IsRunning) Then
                msg = String.Format(Messages.GetString(9686), StnStatusEvent.StnConfig.Name)
            Else
                msg = String.Format(Messages.GetString(9768), StnStatusEvent.StnConfig.Name)
            End If
            AppLogger.LogMsg(LogLevel.Info, msg)
        End If
        If StnStatusEvent.ReaderOnLineChanged Then
            If (StnStatusEvent.NewStatus.ReaderIsOnline) Then
                msg = String.Format(Messages.GetString(9834), StnStatusEvent.StnConfig.Name)
            Else
                msg = String.Format(Messages.GetString(9934), StnStatusEvent.StnConfig.Name)
            End If
            AppLogger.LogMsg(LogLevel.Info, msg)
        End If
    End Sub

    ''' <summary>
    ''' Creates a New Station Event argument and sends it along to the while checking to see if state changes have occured 
    ''' </summary>
    Protected Sub OnStationStatusUpdate(ByVal StnInfo As StationInfo, ByVal NewStnStatus As StationStatus)
        ' make sure the new status is not nothing
        If (NewStnStatus IsNot Nothing) Then
            ' Create a new Station status event class which takes the station master , the current station status , 
            ' and the new station status and compares them to determine which properties have changed
            Dim StnStatusEvent As New StationStatusEvent(StnInfo.StnMaster, StnInfo.StnStatus, NewStnStatus)
            ' update the stations status record with the new status
            StnInfo.StnStatus.Copy(NewStnStatus)
            ' check to see if any of the status change events 
            If StnStatusEvent.AnyStateChanges() Then
                ' Only reached when the status event reports a change.
                OnStationStatusEvent(StnStatusEvent)
            End If
        End If
    End Sub

#End Region

#Region "Station Manager Event Handlers"

    Private Sub ClientStatusChanged(ByVal StnMaster As StationMaster, ByVal StnStatus As StationStatus)
        ' locate the station based on its IP address
        Dim stnInfo = LookupStationByIPAddress(StnMaster.IPAddress)
        If (stnInfo IsNot Nothing) Then
            ' if the station info object is not nothing update it events 
            stnInfo.StnMaster = StnMaster
            stnInfo.LogTransaction(Messages.GetString(10036))
            OnStationStatusUpdate(stnInfo, StnStatus)
        Else
            ' otherwise if the station could not be found sets the update station list flag to force all station to updated with all new changes 
            mUpdateStationList.Set()
        End If
    End Sub

    Private Sub ClientTransactionReceived(ByVal StnMaster As StationMaster, ByVal Msg As String)
        Dim stnInfo = LookupStationByIPAddress(StnMaster.IPAddress)
        If (stnInfo IsNot Nothing) Then
            stnInfo.StnMaster = StnMaster
            stnInfo.LogTransaction(Msg)
        Else
            mUpdateStationList.Set()
        End If
    End Sub

    Private Sub ClientLoggedOnOff(ByVal StnMaster As StationMaster, ByVal IsLoggedOn As Boolean)
        Dim stnInfo = LookupStationByIPAddress(StnMaster.IPAddress)
        If (stnInfo IsNot Nothing) Then
            stnInfo.StnMaster = StnMaster
            If (IsLoggedOn) Then
                stnInfo.StationLoggedOn()
                ' IsOnLine is set directly, without a status event, so no online or offline entry
                ' is logged and no StateUpdate is raised. ConnectionStateUpdate is raised even if
                ' the state did not change.
                stnInfo.StnStatus.IsOnLine = True
            Else
                stnInfo.StationLoggedOff()
                stnInfo.StnStatus.IsOnLine = False
            End If
            RaiseEvent StationChanged(StationEventType.ConnectionStateUpdate, stnInfo)
        Else
            mUpdateStationList.Set()
        End If

    End Sub


    Private Sub CheckForIdleStationsTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        ' This runs on a timer thread and only signals the manager thread.
        mCheckForIdleStationsEvent.Set()
    End Sub

#End Region

#Region "Station Manager Private  Class Properties and Data Members"

    Protected mShutdownInProgress As Boolean

    ''' <summary>Set to TRUE if the manager has been initialized. </summary>
    Protected mInitialized As Boolean = False

    ''' <summary> List of live Station Info Objects </summary>
    Protected mStnInfoList As New List(Of StationInfo)

    ''' <summary> Event that is set to let the manager know that it need to get all current stations from the database and update its own list of station info objects </summary>
    Protected mUpdateStationList As New ManualResetEvent(False)

    ''' <summary> Event that is set to let the manager know that it need to check if any of the current stations are not currently connected to there token readers,
    '''            the stations threads are running but the connection to the device has gone dead </summary>
    Protected mCheckForIdleStationsEvent As New ManualResetEvent(False)

    ''' <summary> Set to to check for idle connections </summary>
    Protected mCheckForIdleStationsTimer As System.Timers.Timer

#End Region


End Class
End Namespace
