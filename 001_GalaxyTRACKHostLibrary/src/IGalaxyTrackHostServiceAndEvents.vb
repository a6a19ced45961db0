Imports System.ServiceModel

''' <summary>
''' Requires a session-capable duplex binding; events reach clients through
''' IGalaxyTrackHostServiceEvents.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, CallbackContract:=GetType(IGalaxyTrackHostServiceEvents))>  _
Public Interface IGalaxyTrackHostService
    <OperationContract()>  _
    Function GetVersion() As String
    <OperationContract()>  _
    Sub SetLogLevel(Level As Integer)
    <OperationContract()>  _
    Sub Subscribe()
    <OperationContract()>  _
    Sub Unsubscribe()
    <OperationContract()>  _
    Function GetAllStations() As List(Of StationInfo)
    <OperationContract()>  _
    Function UpdateStationList() As Boolean
End Interface

''' <summary>
''' Callbacks from the host to a subscribed client. One-way, so the host does not wait for the client.
''' </summary>
Public Interface IGalaxyTrackHostServiceEvents
    <OperationContract(IsOneWay:=True)>  _
    Sub StationChanged(EventType As StationEventType, StnInfo As StationInfo)
End Interface
