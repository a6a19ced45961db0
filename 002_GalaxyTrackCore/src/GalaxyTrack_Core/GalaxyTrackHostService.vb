' A single-instance WCF service that reports the version, sets the log level, passes station-list
' calls to SystemManager and manages duplex callbacks. Subscribe stores the caller's callback
' channel in a shared list. A shared constructor hooks SystemManager.StationChanged, so each
' station change is pushed to every stored callback. Callbacks that fail with a communication or
' timeout error are collected during the locked broadcast and removed afterwards, so dead clients
' drop out even without Unsubscribe.
Imports GalaxyTrackHostLibrary
Imports System.ServiceModel
Imports RenleTro.Logger


Namespace GalaxyTrack_Core
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)> _
Public Class GalaxyTrackHostService
    Implements IGalaxyTrackHostService

    ''' <summary>Kinds of station whose changes are passed on to subscribers.</summary>
    Private Const CARD_STATION As Boolean = True
    ''' <summary>
    ''' With CARD_STATION set to True, the early-return test in OnStationChanged is never met; only
    ''' setting both to False turns off the broadcast.
    ''' </summary>
    Private Const CARD_PLC As Boolean = False

    Private Shared _EventSubscribers As New List(Of IGalaxyTrackHostServiceEvents)
    Private Shared _EventSubscribersRemove As New List(Of IGalaxyTrackHostServiceEvents)

    ''' <summary>
    ''' The shared constructor runs once per process, so the handler is attached once no matter how
    ''' many instances exist.
    ''' </summary>
    Shared Sub New()
        AddHandler SystemManager.StationChanged, AddressOf OnStationChanged
    End Sub

    Public Function GetVersion() As String Implements IGalaxyTrackHostService.GetVersion
        Return My.Application.Info.Version.ToString
    End Function

    Public Sub SetLogLevel(Level As Integer) Implements IGalaxyTrackHostService.SetLogLevel
        ' A level outside 0 to 5 is logged, and the current loggers are left unchanged.
        If Level < 0 OrElse Level > 5 Then
            AppLogger.LogMsgUncond(LogLevel.Error, "Invalid log level ({0}) detected.  Must be between 0 and 5", Level.ToString)
            Return
        End If
        ' Clearing first leaves exactly one event-log logger; for example, SetLogLevel(3) replaces
        ' any earlier logger with one at level 3.
        AppLogger.Clear()
        AppLogger.Add(New WindowsEventLogLogger(CType(Level, LogLevel), "CoreService", "GalaxyTrack"))
        AppLogger.LogMsgUncond(LogLevel.Information, "Log Level {0} selected.", Level.ToString)
    End Sub

#Region "Subscription Management"

    Public Sub Subscribe() Implements IGalaxyTrackHostService.Subscribe
        AppLogger.LogMsg(LogLevel.Information, "Host Service - Subscribe - {0}", OperationContext.Current.SessionId)
        ' This needs a duplex session: the channel is the proxy for the calling client's callback
        ' contract.
        AddSubscriber(OperationContext.Current.GetCallbackChannel(Of IGalaxyTrackHostServiceEvents))
    End Sub

    Public Sub Unsubscribe() Implements IGalaxyTrackHostService.Unsubscribe
        AppLogger.LogMsg(LogLevel.Information, "Host Service - Unsubscribe - {0}", OperationContext.Current.SessionId)
        RemoveSubscriber(OperationContext.Current.GetCallbackChannel(Of IGalaxyTrackHostServiceEvents))
    End Sub

#End Region

#Region "System Proxy Functions"

    Public Function GetAllStations() As System.Collections.Generic.List(Of GalaxyTrackHostLibrary.StationInfo) Implements IGalaxyTrackHostService.GetAllStations
        Return SystemManager.GetAllStations
    End Function

    Public Function UpdateStationList() As Boolean Implements IGalaxyTrackHostService.UpdateStationList
        Return SystemManager.UpdateStationList
    End Function

#End Region

#Region "Event Handlers"

    Private Shared Sub OnStationChanged(EventType As StationEventType, StnInfo As StationInfo)
        If Not CARD_STATION And Not CARD_PLC Then _
            Return
        ' Failed clients are gathered here rather than removed inside the For Each, because
        ' changing _EventSubscribers during enumeration would throw.
        Dim RemoveList As New List(Of IGalaxyTrackHostServiceEvents)
        SyncLock _EventSubscribers
            For Each s In _EventSubscribers
                ' Any exception other than the two types caught here escapes the loop and ends the
                ' broadcast for the remaining subscribers.
                Try
                    s.StationChanged(EventType, StnInfo)
                Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException
                    AppLogger.LogMsg(LogLevel.Warning, "Host Service - OnStationChanged exception. " & ex.Message & ex.StackTrace)
                    RemoveList.Add(s)
                End Try
            Next
        End SyncLock
        RemoveSubscriber(RemoveList)
    End Sub

    Private Shared Sub RemoveSubscriber(ByVal Subscribers As List(Of IGalaxyTrackHostServiceEvents))
        If Subscribers.Count > 0 Then
            For Each s In Subscribers
                Try
                    RemoveSubscriber(s)
                Catch ex As Exception
                End Try
            Next
            ' Empties the caller's list once every entry has been removed.
            Subscribers.Clear()
        End If
    End Sub

    Private Sub AddSubscriber(ByVal Subscriber As IGalaxyTrackHostServiceEvents)
        SyncLock _EventSubscribers
            ' Nothing is ignored, and so is a second Subscribe of the same client.
            If Subscriber IsNot Nothing AndAlso Not _EventSubscribers.Contains(Subscriber) Then _EventSubscribers.Add(Subscriber)
        End SyncLock
    End Sub

    Private Shared Sub RemoveSubscriber(ByVal Subscriber As IGalaxyTrackHostServiceEvents)
        SyncLock _EventSubscribers
            Try
                ' AddSubscriber keeps no duplicates, so one Remove takes the client out.
                _EventSubscribers.Remove(Subscriber)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

#End Region

End Class
End Namespace
