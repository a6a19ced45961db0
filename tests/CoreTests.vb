' Tests of the core service (002): its start job through SvcMain's own OnStart, App.Configuration,
' the station endpoint over basicHttpBinding, the UI endpoint's service type, and the station and
' purge managers' rules that run without the licence or a SQL Server.
' All tests are in one class, so xunit runs them one after another (they share App.Configuration).
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.ServiceModel
Imports GalaxyTrack_Core
Imports GalaxyTrackHostLibrary
Imports RenleTro.GalaxyTrack.Midalor
Imports RenleTro.Logger
Imports Xunit

' The tests share loopback ports and static state (App.Configuration, event handlers): one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CoreTests

    ' No SQL Server is reachable here. A loopback TCP port where nothing listens is refused only after
    ' SqlClient's retries (about 15 s); a named-pipe data source is refused by Mono's SqlClient at once.
    Private Const NoSqlServerPipe As String = "np:\\127.0.0.1\pipe\sql\query"
    Private Const NoSqlServerTcp As String = "Data Source=127.0.0.1,1;Initial Catalog=GT;Integrated Security=True;Connect Timeout=1"

    Private Shared Function FindLicenseException(ex As Exception) As LicenseException
        While ex IsNot Nothing AndAlso TypeOf ex IsNot LicenseException
            ex = ex.InnerException
        End While
        Return CType(ex, LicenseException)
    End Function

    ' Job 1: mono-service calls OnStart. The first run copies My.Settings into HostConfig.xml, then
    ' the start ends at SystemManager, whose shared constructor meets the licence refusal.
    <Fact>
    Public Sub StartUpgradesSettingsThenEndsAtLicenceRefusal()
        Dim logDir = Path.Combine(Path.GetTempPath(), "CoreTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(logDir)
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & logDir)
        ' First run: no HostConfig.xml, and (App.Configuration being loaded once per process, maybe
        ' from a leftover file) not yet upgraded.
        File.Delete(App.HostConfiguration.FilePath)
        App.Configuration.SettingsUpgraded = False
        Dim svc As New SvcMain()
        Try
            Dim onStart = GetType(SvcMain).GetMethod("OnStart", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim ex = Assert.Throws(Of TargetInvocationException)(Function() onStart.Invoke(svc, New Object() {New String() {}}))
            Dim tie = Assert.IsType(Of TypeInitializationException)(ex.InnerException)
            Assert.Equal(GetType(SystemManager).FullName, tie.TypeName)
            Assert.NotNull(FindLicenseException(tie))

            Dim saved = App.HostConfiguration.Load()
            Assert.True(saved.SettingsUpgraded)
            Assert.Equal(90, saved.EventLogPurgeDays)
            Assert.Equal(90, saved.TagObservationLogPurgeDays)
            Assert.Equal("localhost", saved.SQLDataSource)
            Assert.Equal("GalaxyTrack", saved.SQLInitialCatalog)
            Assert.True(saved.SQLIntegratedSecurity)
            Assert.Equal("", saved.SQLUser)
            Assert.Equal("", saved.SQLPassword)

            ' The start entry (string 10066) reached the event log before the refusal.
            Dim entries = Directory.GetFiles(logDir, "*", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f))
            Assert.Contains(entries, Function(t) t.Contains("#10066"))
        Finally
            AppLogger.Clear()
            File.Delete(App.HostConfiguration.FilePath)
            Directory.Delete(logDir, True)
        End Try
    End Sub

    ' Job 1: App.Configuration's Write, then a fresh Load of HostConfig.xml, keeps every setting.
    <Fact>
    Public Sub ConfigurationWrittenAndReadBack()
        Dim cfg As New App.HostConfiguration With {
            .SettingsUpgraded = True, .EventLogPurgeDays = 45, .TagObservationLogPurgeDays = 120,
            .SQLDataSource = "srv\inst", .SQLInitialCatalog = "GT", .SQLIntegratedSecurity = True,
            .SQLUser = "u", .SQLPassword = "p<&>", .MidalorDataSource = "mds", .MidalorLinkedDB = "LNK"}
        Try
            cfg.Write()
            Dim back = App.HostConfiguration.Load()
            Assert.Equal(Of Object)(
                {True, 45, 120, "srv\inst", "GT", True, "u", "p<&>", "mds", "LNK"},
                {back.SettingsUpgraded, back.EventLogPurgeDays, back.TagObservationLogPurgeDays, back.SQLDataSource,
                 back.SQLInitialCatalog, back.SQLIntegratedSecurity, back.SQLUser, back.SQLPassword,
                 back.MidalorDataSource, back.MidalorLinkedDB})
        Finally
            File.Delete(App.HostConfiguration.FilePath)
        End Try
    End Sub

    ' The connection string every data job uses: user and password only without integrated security.
    <Fact>
    Public Sub SqlConnectionStringFollowsSecuritySetting()
        Dim c = App.Configuration
        Dim old = {c.SQLDataSource, c.SQLInitialCatalog, c.SQLUser, c.SQLPassword}
        Dim oldIntegrated = c.SQLIntegratedSecurity
        Try
            c.SQLDataSource = "srv" : c.SQLInitialCatalog = "GT" : c.SQLUser = "u" : c.SQLPassword = "p"
            c.SQLIntegratedSecurity = True
            Dim b As New SqlConnectionStringBuilder(AppDataPaths.AppDataFolders.GetSqlConnectionString())
            Assert.Equal({"srv", "GT", "", ""}, {b.DataSource, b.InitialCatalog, b.UserID, b.Password})
            Assert.True(b.IntegratedSecurity)

            c.SQLIntegratedSecurity = False
            b = New SqlConnectionStringBuilder(AppDataPaths.AppDataFolders.GetSqlConnectionString())
            Assert.Equal({"srv", "GT", "u", "p"}, {b.DataSource, b.InitialCatalog, b.UserID, b.Password})
            Assert.False(b.IntegratedSecurity)
        Finally
            c.SQLDataSource = old(0) : c.SQLInitialCatalog = old(1) : c.SQLUser = old(2) : c.SQLPassword = old(3)
            c.SQLIntegratedSecurity = oldIntegrated
        End Try
    End Sub

    ' Job 2: the station endpoint over basicHttpBinding on loopback. GetVersion answers; StationLogOn
    ' finds the caller's address (GetClientIP) and, with no SQL Server, replies with the database error.
    <Fact>
    Public Sub StationEndpointAnswersOverBasicHttp()
        Dim oldSource = App.Configuration.SQLDataSource
        App.Configuration.SQLDataSource = NoSqlServerPipe
        Dim address = New Uri("http://127.0.0.1:18732/GalaxyTrackData")
        Dim host As New ServiceHost(GetType(GalaxyTrackData), address)
        host.AddServiceEndpoint(GetType(IGalaxyTrackData), New BasicHttpBinding(), "")
        Dim factory As ChannelFactory(Of IGalaxyTrackData) = Nothing
        Try
            host.Open()
            factory = New ChannelFactory(Of IGalaxyTrackData)(New BasicHttpBinding(), New EndpointAddress(address))
            Dim client = factory.CreateChannel()
            Assert.Equal(New GalaxyTrackData().GetVersion(), client.GetVersion())
            Dim reply = client.StationLogOn()
            Assert.Equal(ErrorCode.DatabaseError, reply.ErrCode)
            Assert.Equal("Unable to connect to the database", reply.ErrMsg)
        Finally
            If factory IsNot Nothing Then factory.Abort()
            host.Abort()
            App.Configuration.SQLDataSource = oldSource
        End Try
    End Sub

    ' Job 3: the UI endpoint's service hooks SystemManager.StationChanged in its shared constructor,
    ' so creating it (as its ServiceHost does) ends at the licence refusal.
    <Fact>
    Public Sub UIEndpointServiceEndsAtLicenceRefusal()
        Dim ex = Assert.Throws(Of TypeInitializationException)(Function() New GalaxyTrackHostService())
        Assert.Equal(GetType(GalaxyTrackHostService).FullName, ex.TypeName)
        Assert.NotNull(FindLicenseException(ex))
    End Sub

    ' Gives the test the station manager's own protected list and checks.
    Private Class OpenStationManager
        Inherits StationManager
        Public Sub Add(s As StationInfo)
            mStnInfoList.Add(s)
        End Sub
        Public Sub CheckIdle()
            CheckForIdleStations()
        End Sub
        Public Sub Update(s As StationInfo, status As StationStatus)
            OnStationStatusUpdate(s, status)
        End Sub
    End Class

    Private Shared Function OnlineStation(ip As String, lastTx As DateTime) As StationInfo
        Dim s As New StationInfo(New StationMaster With {.Name = ip, .IPAddress = ip}, New StationStatus(TimeSpan.Zero, True, True, True))
        s.LastTxTime = lastTx
        Return s
    End Function

    ' Job 4: an online station silent for the idle timeout (45 s) goes offline with a
    ' ConnectionStateUpdate; a recent one stays. A status change raises StateUpdate, a repeat nothing.
    <Fact>
    Public Sub StationManagerIdleTimeoutAndStatusChanges()
        Dim mgr As New OpenStationManager()
        Dim seen As New List(Of String)
        AddHandler mgr.StationChanged, Sub(e As StationEventType, s As StationInfo) seen.Add(e.ToString() & " " & s.Name)
        Dim idle = OnlineStation("10.0.0.1", DateTime.Now.AddSeconds(-46))
        Dim busy = OnlineStation("10.0.0.2", DateTime.Now.AddSeconds(-30))
        mgr.Add(idle)
        mgr.Add(busy)

        mgr.CheckIdle()
        Assert.False(idle.IsOnLine)
        Assert.True(busy.IsOnLine)
        Assert.Equal({"ConnectionStateUpdate 10.0.0.1"}, seen)

        seen.Clear()
        mgr.Update(busy, New StationStatus(TimeSpan.Zero, False, True, True))
        mgr.Update(busy, New StationStatus(TimeSpan.Zero, False, True, True))
        Assert.False(busy.StnStatus.IsEnabled)
        Assert.Equal({"StateUpdate 10.0.0.2"}, seen)
    End Sub

    ' Job 5: the purge manager's thread starts and stops on shutdown; a purge whose database is
    ' unreachable reports False instead of throwing into that thread.
    <Fact>
    Public Sub PurgeManagerStopsAndPurgeFailureIsReported()
        Dim mgr As New DatabasePurgeManager()
        mgr.Start()
        Assert.True(mgr.ShutdownWithWait(10000))

        Using conn As New SqlConnection(NoSqlServerTcp)
            Assert.False(DatabasePurgeManager.PurgeTable(conn, "DELETE TOP (@batch) EventLog", 1000, DateTime.Now))
            Assert.Equal(ConnectionState.Closed, conn.State)
        End Using
    End Sub

End Class
