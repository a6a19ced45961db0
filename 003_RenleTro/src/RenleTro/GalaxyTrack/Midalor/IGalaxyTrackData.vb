' Declares a WCF service contract for a station to check serial numbers, look up sales data,
' report its status and tag observations, and log on and off. Every operation except GetVersion
' and GetSalesData answers with a StationReply.
Imports System.ServiceModel
Namespace RenleTro.GalaxyTrack.Midalor
    <ServiceContract()> Public Interface IGalaxyTrackData
        <OperationContract()>
        Function IsSerialNumberDuplicate(CustomerNbr As String, SerialNumber As String, ByRef IsDuplicate As Boolean) As StationReply
        <OperationContract()>
        Function GetSalesData(ShopOrder As String) As SalesDataReply
        <OperationContract()>
        Function GetVersion() As String
        <OperationContract()>
        Function SetStationStatus(UpTime As TimeSpan, IsEnabled As Boolean, IsRunning As Boolean, ReaderOnLine As Boolean) As StationReply
        <OperationContract()>
        Function SetStationStatus_v2(Status As StationStatus) As StationReply
        <OperationContract()>
        Function LogTagObservation(TagObs As TagObservation) As StationReply
        <OperationContract()>
        Function StationLogOn() As StationReply
        <OperationContract()>
        Function StationLogOff() As StationReply
    End Interface
End Namespace
