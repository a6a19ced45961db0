' Tests of the host library (001): CoreUIControl against a loopback UI host (job 6), StationControl's
' forwarding of real status changes (job 7), StartStopTimer and the contracts' rules (job 8).
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.ServiceModel
Imports System.Threading
Imports GalaxyTRACKHostLibrary
Imports RenleTro.GalaxyTrack.Midalor
Imports RenleTro.Utility
Imports Xunit

Public Class HostLibraryTests

    ' Stands in for the core's UI endpoint: one instance serves every call and keeps the subscriber.
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
    Public Class LoopbackUIHost
        Implements IGalaxyTrackHostService
        Public Callback As IGalaxyTrackHostServiceEvents
        Public Level As Integer = -1
        Public Reloads As Integer
        Public Unsubscribed As Boolean

        Public Function GetVersion() As String Implements IGalaxyTrackHostService.GetVersion
            Return "9.8.7"
        End Function
        Public Sub SetLogLevel(Level As Integer) Implements IGalaxyTrackHostService.SetLogLevel
            Me.Level = Level
        End Sub
        Public Sub Subscribe() Implements IGalaxyTrackHostService.Subscribe
            Callback = OperationContext.Current.GetCallbackChannel(Of IGalaxyTrackHostServiceEvents)()
        End Sub
        Public Sub Unsubscribe() Implements IGalaxyTrackHostService.Unsubscribe
            Unsubscribed = True
        End Sub
        Public Function GetAllStations() As List(Of StationInfo) Implements IGalaxyTrackHostService.GetAllStations
            Return New List(Of StationInfo) From {North()}
        End Function
        Public Function UpdateStationList() As Boolean Implements IGalaxyTrackHostService.UpdateStationList
            Reloads += 1
            Return True
        End Function
    End Class

    Private Shared Function North() As StationInfo
        Return New StationInfo(New StationMaster With {.Name = "North", .IPAddress = "127.0.0.1"},
                               New StationStatus(TimeSpan.FromMinutes(1), True, True, True))
    End Function

    ' Job 6: CoreUIControl, given the endpoint name from tests/App.config, subscribes on its own
    ' thread, reports the connection, forwards every call and passes the host's station notices on
    ' through CoreUICallbackHandler.StationChanged; on shutdown it unsubscribes.
    <Fact>
    Public Sub CoreUIControlSubscribesForwardsCallsAndNotices()
        Dim svc As New LoopbackUIHost()
        Dim host As New ServiceHost(svc, New Uri("net.tcp://localhost:18731/HostLibraryTests"))
        host.AddServiceEndpoint(GetType(IGalaxyTrackHostService), New NetTcpBinding(SecurityMode.None), "")
        Dim connected As New ManualResetEvent(False)
        Dim noticed As New ManualResetEvent(False)
        Dim notice As Tuple(Of StationEventType, StationInfo) = Nothing
        Dim onNotice As StationChangedDelegate = Sub(t, s)
                                                     notice = Tuple.Create(t, s)
                                                     noticed.Set()
                                                 End Sub
        Dim ui As New CoreUIControl("HostLibraryTests_UI")
        AddHandler ui.ConnectionStatusChanged, Sub(sender, isConnected) If isConnected Then connected.Set()
        AddHandler CoreUICallbackHandler.StationChanged, onNotice
        Try
            ' Before its thread has subscribed, calls answer the not-connected defaults.
            Assert.Equal("", ui.GetVersion())
            Assert.Empty(ui.GetAllStations())
            ' Started before the host: the failed first subscribe is retried.
            ui.Start()
            Thread.Sleep(500)
            host.Open()
            Assert.True(connected.WaitOne(15000), "no connection change to True")
            Assert.True(ui.IsConnected)
            Assert.NotNull(svc.Callback)

            Assert.Equal("9.8.7", ui.GetVersion())
            Dim stn = Assert.Single(ui.GetAllStations())
            Assert.Equal("North", stn.Name)
            Assert.True(stn.IsOnLine)
            ui.UpdateStationList()
            ui.SetLogLevel(4)
            Assert.Equal(1, svc.Reloads)
            Assert.Equal(4, svc.Level)

            svc.Callback.StationChanged(StationEventType.StateUpdate, North())
            Assert.True(noticed.WaitOne(10000), "station notice not passed on")
            Assert.Equal(StationEventType.StateUpdate, notice.Item1)
            Assert.Equal("127.0.0.1", notice.Item2.IPAddress)

            Assert.True(ui.ShutdownWithWait(10000), "CoreUIControl thread did not end")
            Assert.True(svc.Unsubscribed)
        Finally
            RemoveHandler CoreUICallbackHandler.StationChanged, onNotice
            ui.Shutdown()
            host.Abort()
        End Try
    End Sub

    ' Job 7: StationControl's thread turns queued statuses into StationStatusEvents on the shared
    ' queue, but only where a flag changed (uptime alone is no change). A reading has to be a
    ' TagObservation, whose making ends at the licence refusal.
    <Fact>
    Public Sub StationControlForwardsOnlyRealStatusChanges()
        Dim queue As New BlockingQueue(Of Object)(10)
        Dim ctl As New StationControl(New StationMaster With {.Name = "North"}, queue)
        ctl.Start()
        Try
            ' Starts offline, so the first online status is a change.
            Assert.True(ctl.WsLogStationStatus(New StationStatus(TimeSpan.FromMinutes(1), True, True, True)))
            Assert.True(queue.WaitDequeue.WaitOne(10000))
            Dim ev = Assert.IsType(Of StationStatusEvent)(queue.Dequeue())
            Assert.True(ev.IsOnLineChanged)
            Assert.Equal("North", ev.StnConfig.Name)

            ctl.WsLogStationStatus(New StationStatus(TimeSpan.FromMinutes(2), True, True, True))
            ctl.WsLogStationStatus(New StationStatus(TimeSpan.FromMinutes(3), True, True, False))
            Assert.True(queue.WaitDequeue.WaitOne(10000))
            ev = Assert.IsType(Of StationStatusEvent)(queue.Dequeue())
            Assert.True(ev.ReaderOnLineChanged AndAlso Not ev.IsOnLineChanged)
            Assert.True(queue.IsEmpty)
            Assert.False(ctl.Status.ReaderIsOnline)

            Dim ex = Assert.Throws(Of TypeInitializationException)(Function() ctl.WsLogTagObservation(New TagObservation()))
            Assert.IsType(Of LicenseException)(ex.InnerException)
        Finally
            Assert.True(ctl.ShutdownWithWait(10000))
        End Try
    End Sub

    ' Job 8: StartStopTimer fires its callback once, Period after Start.
    <Fact>
    Public Sub StartStopTimerFiresOnceAfterPeriod()
        Dim count As Integer
        Dim fired As New ManualResetEvent(False)
        Dim sw = Stopwatch.StartNew()
        Dim elapsed As Long
        Using t As New StartStopTimer(Sub(o)
                                          elapsed = sw.ElapsedMilliseconds
                                          Interlocked.Increment(count)
                                          fired.Set()
                                      End Sub, TimeSpan.FromMilliseconds(100))
            t.Start()
            Assert.True(fired.WaitOne(10000))
            Thread.Sleep(400)
        End Using
        Assert.InRange(elapsed, 90L, 10000L)
        Assert.Equal(1, count)
    End Sub

    ' Start while running keeps the countdown; Reset restarts it; Stop means no call. Judged by the
    ' order of the calls against a reference timer (thread-pool delays under load keep the order).
    <Fact>
    Public Sub StartStopTimerStartKeepsResetRestartsStopCancels()
        Dim seq As Integer, order(3) As Integer, calls(3) As Integer
        Dim fired = Enumerable.Range(0, 4).Select(Function(i) New ManualResetEvent(False)).ToArray()
        Dim make = Function(i As Integer, ms As Integer) New StartStopTimer(Sub(o)
                                                                                order(i) = Interlocked.Increment(seq)
                                                                                Interlocked.Increment(calls(i))
                                                                                fired(i).Set()
                                                                            End Sub, TimeSpan.FromMilliseconds(ms))
        Using kept = make(0, 800), restarted = make(1, 800), stopped = make(2, 50), reference = make(3, 600)
            kept.Start() : restarted.Start() : stopped.Start()
            stopped.Stop()
            Thread.Sleep(400)
            ' Due now: kept at 800 ms, reference at 1000 ms or later, restarted 200 ms after that.
            kept.Start()
            restarted.Reset()
            reference.Start()
            Assert.True(fired(0).WaitOne(10000) And fired(1).WaitOne(10000) And fired(3).WaitOne(10000))
            Thread.Sleep(200)
            Assert.Equal({1, 1, 0, 1}, calls)
            Assert.True(order(0) < order(3), "Start while running restarted the countdown")
            Assert.True(order(3) < order(1), "Reset did not restart the countdown")
        End Using
    End Sub

    ' StationMaster and StationConfig store addresses normalised (unparsable as Nothing) and compare
    ' by value: StationMaster with VB string equality (Nothing = "", case counts), StationConfig
    ' ignoring case and including the tag activity settings.
    <Fact>
    Public Sub IPAddressIsNormalisedAndStationsCompareByValue()
        Dim m As New StationMaster With {.IPAddress = "0:0:0:0:0:0:0:1"}
        Assert.Equal("::1", m.IPAddress)
        m.IPAddress = "FE80:0000::0001"
        Assert.Equal("fe80::1", m.IPAddress)
        m.IPAddress = "station-7"
        Assert.Null(m.IPAddress)
        Dim c As New StationConfig("North", "Dock", "0:0:0:0:0:0:0:1")
        Assert.Equal("::1", c.IPAddress)
        c.IPAddress = "station-7"
        Assert.Null(c.IPAddress)

        Dim a As New StationMaster With {.Name = "North", .Description = Nothing, .IPAddress = "::1"}
        Dim b As New StationMaster With {.Name = "North", .Description = "", .IPAddress = "0:0:0:0:0:0:0:1"}
        Assert.True(a = b)
        b.Name = "NORTH"
        Assert.True(a <> b)

        Dim c1 As New StationConfig("North", "Dock", "::1")
        Dim c2 As New StationConfig("NORTH", "dock", "0:0:0:0:0:0:0:1")
        Assert.True(c1 = c2)
        c2.TagActivityMax = 5
        Assert.True(c1 <> c2)
    End Sub

    ' StationInfo stamps: log on and log off set their time and LastTxTime to one value, and name
    ' the transaction.
    <Fact>
    Public Sub StationInfoStampsLogOnAndLogOff()
        Dim info = North()
        info.StationLoggedOn()
        Assert.Equal("Logon", info.LastTransaction)
        Assert.Equal(info.LoggedOn, info.LastTxTime)
        Assert.NotEqual(Date.MinValue, info.LoggedOn)
        info.StationLoggedOff()
        Assert.Equal("LogOff", info.LastTransaction)
        Assert.Equal(info.LoggedOff, info.LastTxTime)
    End Sub

    ' StationStatusEvent built from a station, its stored status and the new one: each flag is set
    ' only when its own field differs; uptime alone is no change.
    <Fact>
    Public Sub StationStatusEventFlagsOnlyChangedFields()
        Dim flip As Action(Of StationStatus)() = {
            Sub(s) s.IsOnLine = Not s.IsOnLine, Sub(s) s.IsEnabled = Not s.IsEnabled,
            Sub(s) s.IsRunning = Not s.IsRunning, Sub(s) s.ReaderIsOnline = Not s.ReaderIsOnline}
        Dim flag As Func(Of StationStatusEvent, Boolean)() = {
            Function(e) e.IsOnLineChanged, Function(e) e.IsEnabledChanged,
            Function(e) e.IsRunningChanged, Function(e) e.ReaderOnLineChanged}
        Dim master As New StationMaster With {.Name = "North"}
        Dim cur As New StationStatus(TimeSpan.FromMinutes(1), True, True, True)
        For i = 0 To 3
            Dim nw As New StationStatus(TimeSpan.FromMinutes(2), True, True, True)
            flip(i)(nw)
            Dim ev As New StationStatusEvent(master, cur, nw)
            For j = 0 To 3
                Assert.Equal(i = j, flag(j)(ev))
            Next
            Assert.True(ev.AnyStateChanges())
            Assert.Same(nw, ev.NewStatus)
            Assert.Same(master, ev.StnConfig)
        Next
        Assert.False(New StationStatusEvent(master, cur, New StationStatus(TimeSpan.FromMinutes(9), True, True, True)).AnyStateChanges())
    End Sub

End Class
