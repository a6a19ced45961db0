' Keeps a duplex named-pipe connection to the host service alive and turns the service's station
' callbacks into one StationEvent for subscribers. Connect builds a new channel factory and proxy
' and watches the channel's open, close and fault events. A failed attempt, or a closed or faulted
' channel, starts a timer that calls Connect again until the channel is open or opening.
' StartStopTimer wraps a restartable one-shot threading timer.
Imports RenleTro
Imports RenleTro.GalaxyTRACK.AIM
Imports System.ServiceModel

Public Class GalaxyTRACKHostClient
    Implements IGalaxyTRACKHostServiceCallback
    Public Enum StationEventType
        Added
        ConnectionChange
        Modified
        Removed
        StatusChange
    End Enum
    Public Delegate Sub StationEventDelegate(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)
    Public Event StationEvent As StationEventDelegate
    Protected mPipeProxy As IGalaxyTRACKHostService
    Protected mPipefactory As ChannelFactory(Of IGalaxyTRACKHostService)
    ''' <summary>
    ''' Timers.Timer repeats by default, so while it is started it retries every 40 ms. Connect and
    ''' a successful open both stop it.
    ''' </summary>
    Protected ReadOnly mConnectionTimer As New Timers.Timer(40)

    Public Sub New()
        AddHandler mConnectionTimer.Elapsed, AddressOf ConnectionTimerHandler
        Connect()
    End Sub

    Protected Sub Connect()
        ' Stop the autoconnect timer during the connection process
        mConnectionTimer.Stop()
        ' Me is the object the service calls back into. Each attempt replaces both fields with a
        ' new factory and proxy.
        mPipefactory = New DuplexChannelFactory(Of IGalaxyTRACKHostService)(Me, My.Resources.strGTLocalPipe)
        mPipeProxy = mPipefactory.CreateChannel
        ' Monitor the proxy open and close events; a faulted channel raises Faulted, not Closed
        AddHandler DirectCast(mPipeProxy, IClientChannel).Opened, AddressOf ProxyOpenedHandler
        AddHandler DirectCast(mPipeProxy, IClientChannel).Closed, AddressOf ProxyClosedHandler
        AddHandler DirectCast(mPipeProxy, IClientChannel).Faulted, AddressOf ProxyClosedHandler
        ' Open the connection
        Try
            DirectCast(mPipeProxy, IClientChannel).Open()
            mPipeProxy.Connect()
        Catch ex As Exception
            Logger.WriteEntry(Logger.LogLevel.Warning, My.Resources.strTryConnectFaulted, ex.Message)
            mConnectionTimer.Start()
        End Try
    End Sub

    Private Sub ConnectionTimerHandler(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Skipping channels that are opened or still opening stops a tick from building a second
        ' proxy during another proxy's handshake.
        If mPipeProxy Is Nothing OrElse (DirectCast(mPipeProxy, IClientChannel).State <> CommunicationState.Opened AndAlso DirectCast(mPipeProxy, IClientChannel).State <> CommunicationState.Opening) Then Connect()
    End Sub

    Private Sub ProxyOpenedHandler(ByVal sender As Object, ByVal e As EventArgs)
        ' Stop the reconnect timer when the connection is opened
        mConnectionTimer.Stop()
    End Sub

    Private Sub ProxyClosedHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Release the pipe factory
        Dim PipeProxy = TryCast(sender, IClientChannel)
        ' Detaching the handlers keeps a channel that raises both Faulted and Closed from running
        ' this cleanup twice.
        If PipeProxy IsNot Nothing Then
            RemoveHandler PipeProxy.Closed, AddressOf ProxyClosedHandler
            RemoveHandler PipeProxy.Faulted, AddressOf ProxyClosedHandler
            RemoveHandler PipeProxy.Opened, AddressOf ProxyOpenedHandler
            PipeProxy = Nothing
        End If
        ' Abort is used rather than Close, since closing a faulted factory throws. The timer then
        ' rebuilds everything through Connect.
        If mPipefactory IsNot Nothing Then mPipefactory.Abort()
        mPipefactory = Nothing
        ' Restart the connection timer
        mConnectionTimer.Start()
    End Sub

    Public Function GetAllStations() As List(Of StationInfo)
        If mPipeProxy IsNot Nothing Then
            Return mPipeProxy.GetAllStations()
        End If
        ' Before any proxy exists, callers get Nothing rather than an empty list.
        Return Nothing
    End Function

    ''' <summary>
    ''' Each callback raises StationEvent with its matching StationEventType and the StationInfo the
    ''' service sent.
    ''' </summary>
    Public Sub StationAdded(ByVal StnInfo As StationInfo) Implements IGalaxyTRACKHostServiceCallback.StationAdded
        RaiseEvent StationEvent(StationEventType.Added, StnInfo)
    End Sub

    Public Sub StationConnectionStatusChanged(ByVal StnInfo As StationInfo) Implements IGalaxyTRACKHostServiceCallback.StationConnectionStatusChanged
        RaiseEvent StationEvent(StationEventType.ConnectionChange, StnInfo)
    End Sub

    Public Sub StationModified(ByVal StnInfo As StationInfo) Implements IGalaxyTRACKHostServiceCallback.StationModified
        RaiseEvent StationEvent(StationEventType.Modified, StnInfo)
    End Sub

    Public Sub StationRemoved(ByVal StnInfo As StationInfo) Implements IGalaxyTRACKHostServiceCallback.StationRemoved
        RaiseEvent StationEvent(StationEventType.Removed, StnInfo)
    End Sub

    Public Sub StationStatusChanged(ByVal StnInfo As StationInfo) Implements IGalaxyTRACKHostServiceCallback.StationStatusChanged
        RaiseEvent StationEvent(StationEventType.StatusChange, StnInfo)
    End Sub
End Class

Public Class StartStopTimer
    Implements IDisposable
    Protected mCallback As System.Threading.TimerCallback
    Protected mPeriod As TimeSpan
    Protected mTimer As System.Threading.Timer
    Public Sub New(ByVal Callback As System.Threading.TimerCallback, ByVal Period As TimeSpan)
        mCallback = Callback
        mPeriod = Period
    End Sub
    Public Sub Reset()
        [Stop]()
        Start()
    End Sub
    Public Sub [Stop]()
        If mTimer IsNot Nothing Then
            mTimer.Dispose()
            mTimer = Nothing
        End If
    End Sub
    Public Sub Start()
        If mTimer Is Nothing Then
            ' An Infinite period makes the timer fire once; a 1.5 s Period gives a due time of
            ' 1500 ms. While a timer exists, Start does nothing, so use Reset to move the deadline
            ' back.
            mTimer = New System.Threading.Timer(mCallback, Nothing, CInt(mPeriod.TotalMilliseconds), Threading.Timeout.Infinite)
        End If
    End Sub
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If mTimer IsNot Nothing Then mTimer.Dispose()
    End Sub
End Class
