Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.GalaxyTrack.Midalor
Imports RenleTro.Threading

Imports GalaxyTrackHostLibrary

Namespace GalaxyTrack_Core
''' <summary>
''' Single instance whose ThreadMain starts the purge and station workers, then blocks until
''' shutdown is requested.
''' </summary>
Public Class SystemManager
    Inherits ThreadManager

    'This is the only instance of this class
    Protected Shared mSysMgr As New SystemManager

    'Configuration file name
    Friend Const ConfigFileName As String = "HostConfig.xml"

    'Stations related
    Protected Shared mStnMgr As StationManager
    ''' <summary>
    ''' Shared, so listeners subscribe on the class rather than an instance.
    ''' </summary>
    Public Shared Event StationChanged As StationChangedDelegate

    'Database cleanup
    Protected mPurgeMgr As DatabasePurgeManager

    ''' <summary>
    ''' Get the single instance
    ''' </summary>
    Public Shared Function GetInstance() As SystemManager
        Return mSysMgr
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "System Manager"
        End Get
    End Property

    'Prevent multiple instances of this class
    Protected Sub New()
    End Sub


    ''' <summary>
    ''' Runs once, before the first use of any shared member, so both factories are registered
    ''' before GetInstance returns.
    ''' </summary>
    Shared Sub New()
        MIDALOR96Factory.Register()
        MIDALOR96AFactory.Register()
    End Sub

    Protected Overrides Sub ThreadMain()
        InitManager()
        Dim waitItems() As System.Threading.WaitHandle = {ShutdownEvent}
        While True
            'Monitor things here that we need to!
            If ShutdownEvent.WaitOne(0, False) Then
                Exit While
            End If
            ' Blocks until ShutdownEvent is set; the check above then ends the loop.
            System.Threading.WaitHandle.WaitAny(waitItems)
        End While
        ShutdownManager()
    End Sub

    Protected Sub InitManager()
        AppLogger.LogMsgUncond(LogLevel.Information, "Initializing")

        mPurgeMgr = New DatabasePurgeManager()
        mPurgeMgr.Start()

        'Start the station manager first and force a station list update
        mStnMgr = New StationManager()
        ' Attached before Start so changes raised during startup are still passed on.
        AddHandler mStnMgr.StationChanged, AddressOf Me.mStnMgr_StationChanged
        mStnMgr.Start()
        mStnMgr.UpdateStationList()
    End Sub

    Public Shared Function GetAllStations() As List(Of StationInfo)
        ' mStnMgr stays Nothing until InitManager runs on the manager thread; callers get an empty
        ' list before then.
        If mStnMgr IsNot Nothing Then
            Return mStnMgr.GetStationList()
        Else
            Return New List(Of StationInfo)
        End If
    End Function

    Public Shared Function UpdateStationList() As Boolean
        If mStnMgr IsNot Nothing Then
            mStnMgr.UpdateStationList()
            Return True
        End If
        Return False
    End Function

    Protected Sub ShutdownManager()
        AppLogger.LogMsgUncond(LogLevel.Information, "Shutting down")

        'Shutdown any running threads
        mStnMgr.Shutdown()
        mPurgeMgr.Shutdown()

        'Wait for everything to shutdown
        mStnMgr.WaitForShutdown(-1)
    End Sub

    Public Sub mStnMgr_StationChanged(EventType As StationEventType, StnInfo As StationInfo)
        RaiseEvent StationChanged(EventType, StnInfo)
    End Sub

End Class
End Namespace
