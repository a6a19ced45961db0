' Declares a WCF service contract through System.ServiceModel attributes, so each member marked
' OperationContract can be called remotely. Lookups return one PartDetailRecord or ColorsRecord,
' and the table calls return whole arrays. Every status and logging call returns a StationReply.
Imports System.ServiceModel

Namespace RenleTro.GalaxyTRACK.AIM
''' <summary>
'''     Service Interface definition that defines the methods used
'''     by tracking stations to read paint data and to log status and events
''' </summary>
<ServiceContract()> Public Interface IGalaxyTRACKData
#Region "Basic data functions"
    ''' <summary>
    ''' Combines the from-part number with an integer color code to select one paint record. The
    ''' next operation does the same for the to-part.
    ''' </summary>
    <OperationContract()> Function GetPaintRecordbyFromPartColorCode(ByVal FromPart As String, ByVal ColorCode As Integer) As PartDetailRecord
    <OperationContract()> Function GetPaintRecordbyToPartColorCode(ByVal ToPart As String, ByVal ColorCode As Integer) As PartDetailRecord
    <OperationContract()> Function GetPaintRecordbyPaintedPart(ByVal PartNbrPainted As String) As PartDetailRecord
    <OperationContract()> Function GetColorsRecord(ByVal ColorCode As Integer) As ColorsRecord
    ''' <summary>
    ''' Returns the full paint table as an array rather than one record.
    ''' </summary>
    <OperationContract()> Function GetPaintTable() As PartDetailRecord()
    <OperationContract()> Function GetColorsTable() As ColorsRecord()
    <OperationContract()> Function GetProcessCodesTable() As ProcessCodesRecord()
#End Region

#Region "Basic service status functions"
    <OperationContract()> Function GetVersion() As String
    ''' <summary>
    ''' The station sends its uptime plus enabled, running and reader-online flags in a single call.
    ''' </summary>
    <OperationContract()> Function SetStationStatus(ByVal UpTime As System.TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As StationReply
#End Region

#Region "Analytics Functions for logging"
    <OperationContract()> Function LogTagObservation(ByVal TagObs As TagObservation) As StationReply
    <OperationContract()> Function LogHookObservation(ByVal HookObs As HookObservation) As StationReply
    ''' <summary>
    ''' Takes no arguments.
    ''' </summary>
    <OperationContract()> Function StationLogOn() As StationReply
    <OperationContract()> Function StationLogOff() As StationReply
#End Region
End Interface
End Namespace
