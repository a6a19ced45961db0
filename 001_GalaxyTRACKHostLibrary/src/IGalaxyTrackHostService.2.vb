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
