Imports System.ServiceModel


''' <summary>
''' Callbacks travel back over the client's own session channel, so a binding without sessions fails
''' when the service opens. Station events reach only the session that called
''' RegisterForStationStatus.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IGalaxyTRACKHostServiceCallback), SessionMode:=SessionMode.Required)>
Public Interface IGalaxyTRACKHostService

    'Returns the version of the GalaxyTRACKHostService
    <OperationContract()> _
    Function GetVersion() As String

    'Allows the client to register for station status events
    <OperationContract()> _
    Sub RegisterForStationStatus()

    ' This function will read the configuration file and return a list of all stations currently
    ' configured as part of the XIN.
    <OperationContract()> _
    Function GetAllStations() As List(Of StationInfo)

    ' This function causes the sync process to retrieve the station list from the configuration file
    <OperationContract()> _
    Function UpdateStationList() As Boolean

End Interface


''' <summary>
''' Every callback is one-way, so the host does not wait for a client reply. These methods can never
''' return values, and client exceptions are not reported back.
''' </summary>
Public Interface IGalaxyTRACKHostServiceCallback

    'Called when new station is added to the XIN
    <OperationContract(IsOneWay:=True)> _
    Sub StationAdded(ByVal StnInfo As StationInfo)

    'Called when configuration has changed on a station
    <OperationContract(IsOneWay:=True)> _
    Sub StationModified(ByVal StnInfo As StationInfo)

    'Called when a station is removed from the XIN
    <OperationContract(IsOneWay:=True)> _
    Sub StationRemoved(ByVal StnInfo As StationInfo)

    'Called when a station's connection status has changed
    <OperationContract(IsOneWay:=True)> _
    Sub StationConnectionStatusChanged(ByVal StnInfo As StationInfo)

    'Called to notify the client of a station status change
    <OperationContract(IsOneWay:=True)> _
    Sub StationStatusChanged(ByVal StnInfo As StationInfo)

End Interface
