Imports System.ServiceModel
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports Localization
Imports RenleTro.Logger

Namespace GalaxyTrack_Core
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SvcMain
    Inherits System.ServiceProcess.ServiceBase


    Public Sub New()
        MyBase.New()
        ' This call is required by the Component Designer.
        InitializeComponent()
        ' Event Logger info Initialization
        Me.EventLog.Log = Messages.GetString(236)
        EventLog.Source = Messages.GetString(8212)
        If Not System.Diagnostics.EventLog.SourceExists(Messages.GetString(8212)) Then
            ' Creating an event source requires administrative rights.
            System.Diagnostics.EventLog.CreateEventSource(Messages.GetString(8212), Messages.GetString(236))
        End If
        If EventLog.MaximumKilobytes <> 10240 Then
            ' Caps the log at 10 MB, and writes the size only when it differs.
            Try
                EventLog.MaximumKilobytes = 10240
            Catch ex As NotSupportedException
                ' Mono's local event log keeps no size cap.
            End Try
        End If

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SvcMain()}
        ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'SvcMain
        '
        Me.ServiceName = Messages.GetString(8212)

    End Sub

#Region "Threading and System Manager Methods "

    Public Const EVENTLOGGER_SOURCE As String = "GalaxyTrackCore"
    Public Const EVENTLOGGER_LOGNAME As String = "GalaxyTrack"

    ''' <summary>System Manager object instance </summary>
    Protected mSysMgr As SystemManager

    Protected mUIHost As ServiceHost
    Protected mClientHost As ServiceHost


    Protected Overrides Sub OnStart(ByVal args() As String)

        ' Logging is set up first, so failures later in startup reach the event log.
        AppLogger.Clear()
        AppLogger.Add(New WindowsEventLogLogger(LogLevel.Warning, Messages.GetString(8212), Messages.GetString(236)))
        AppLogger.LogMsgUncond(LogLevel.Info, Messages.GetString(10066), My.Application.Info.Title, My.Application.Info.Version)

        'Upgrade the config file on the first run of the next version
        If (Not (App.Configuration.SettingsUpgraded)) Then
            ' This runs once, because UpdateConfig sets SettingsUpgraded before writing.
            UpdateConfig()
        End If

        mSysMgr = SystemManager.GetInstance()
        mUIHost = New ServiceHost(GetType(GalaxyTrackHostService))
        ' If an Open call throws, OnStart fails and the service does not start.
        mUIHost.Open()
        mClientHost = New ServiceHost(GetType(GalaxyTrackData))
        mClientHost.Open()
        mSysMgr.Start()
    End Sub

    Protected Overrides Sub OnStop()
        AppLogger.LogMsgUncond(LogLevel.Info, Messages.GetString(10106))
        ' Waits up to 10 s for the manager to stop, then closes the endpoints.
        mSysMgr.ShutdownWithWait(10000)
        mUIHost.Close()
        mClientHost.Close()
    End Sub

    Private Sub UpdateConfig()
        App.Configuration.SettingsUpgraded = True
        App.Configuration.EventLogPurgeDays = My.Settings.EventLogPurgeDays
        App.Configuration.TagObservationLogPurgeDays = My.Settings.TagObservationLogPurgeDays
        ' A connection string such as "Data Source=srv;Initial Catalog=db;Integrated
        ' Security=True" gives DataSource "srv", InitialCatalog "db", IntegratedSecurity True and
        ' an empty user and password. A malformed string throws here.
        Dim conBuilder As New SqlConnectionStringBuilder(My.Settings.GalaxyTrackConnectionString)
        App.Configuration.SQLDataSource = conBuilder.DataSource
        App.Configuration.SQLInitialCatalog = conBuilder.InitialCatalog
        App.Configuration.SQLIntegratedSecurity = conBuilder.IntegratedSecurity
        App.Configuration.SQLUser = conBuilder.UserID
        App.Configuration.SQLPassword = conBuilder.Password
        App.Configuration.Write()

    End Sub

#End Region


End Class


End Namespace
