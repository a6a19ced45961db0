' Wraps the IGalaxyTRACKData service contract in a WCF ClientBase proxy, so callers reach the
' remote tracking service as ordinary method calls. Each constructor only chooses how ClientBase
' finds the endpoint: the default configuration, a named endpoint, an override address, or an
' explicit binding. Each method passes its arguments unchanged to the shared Channel and returns
' the service's answer. Station calls return a StationReply, which reports service-side problems
' through IsError and ErrorMsg. Lookup calls return colour, part or process-code records, either
' singly or as arrays.
Option Strict On
Option Explicit On


Namespace RenleTro.GalaxyTRACK.AIM

    Public Class GalaxyTRACKDataClient
        Inherits System.ServiceModel.ClientBase(Of RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData)
        Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData
        
        ''' <summary>
        ''' Uses the one endpoint configured for the IGalaxyTRACKData contract. If configuration
        ''' holds more than one endpoint for that contract, ClientBase cannot choose between them
        ''' and construction fails.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects the endpoint element by its name attribute in the client configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The given address replaces the address of the named endpoint, while that endpoint's
        ''' binding and behaviours are kept.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file, because the binding and the address are both supplied in
        ''' code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Every call in this class goes through MyBase.Channel, which ClientBase opens on first
        ''' use. Communication failures surface as exceptions from these calls. Once the channel has
        ''' faulted, it cannot be reused, so the client must be aborted and replaced.
        ''' </summary>
        Public Function GetVersion() As String Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.GetVersion
            Return MyBase.Channel.GetVersion
        End Function
        
        ''' <summary>
        ''' Sends all four station state values in one message. Callers should check IsError on the
        ''' returned reply as well as catching exceptions.
        ''' </summary>
        Public Function SetStationStatus(ByVal UpTime As System.TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As RenleTro.GalaxyTRACK.AIM.StationReply Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.SetStationStatus
            Return MyBase.Channel.SetStationStatus(UpTime, IsEnabled, IsRunning, ReaderOnLine)
        End Function
        
        Public Function LogTagObservation(ByVal TagObs As RenleTro.GalaxyTRACK.AIM.TagObservation) As RenleTro.GalaxyTRACK.AIM.StationReply Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.LogTagObservation
            Return MyBase.Channel.LogTagObservation(TagObs)
        End Function
        
        Public Function LogHookObservation(ByVal HookObs As RenleTro.GalaxyTRACK.AIM.HookObservation) As RenleTro.GalaxyTRACK.AIM.StationReply Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.LogHookObservation
            Return MyBase.Channel.LogHookObservation(HookObs)
        End Function
        
        Public Function StationLogOn() As RenleTro.GalaxyTRACK.AIM.StationReply Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.StationLogOn
            Return MyBase.Channel.StationLogOn
        End Function
        
        Public Function StationLogOff() As RenleTro.GalaxyTRACK.AIM.StationReply Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.StationLogOff
            Return MyBase.Channel.StationLogOff
        End Function
        
        ''' <summary>
        ''' Fetches a single colour record by its integer code. GetColorsTable returns the whole set
        ''' as an array.
        ''' </summary>
        Public Function GetColorsRecord(ByVal ColorCode As Integer) As RenleTro.GalaxyTRACK.AIM.ColorsRecord Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.GetColorsRecord
            Return MyBase.Channel.GetColorsRecord(ColorCode)
        End Function
        
        Public Function GetColorsTable() As RenleTro.GalaxyTRACK.AIM.ColorsRecord() Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.GetColorsTable
            Return MyBase.Channel.GetColorsTable
        End Function
        
        ''' <summary>
        ''' These three lookups return the same PartDetailRecord type under different keys: the
        ''' painted part number, the target part plus a colour code, or the source part plus a
        ''' colour code.
        ''' </summary>
        Public Function GetPaintRecordbyPaintedPart(ByVal PartNbrPainted As String) As RenleTro.GalaxyTRACK.AIM.PartDetailRecord Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.GetPaintRecordbyPaintedPart
            Return MyBase.Channel.GetPaintRecordbyPaintedPart(PartNbrPainted)
        End Function
        
        Public Function GetPaintRecordbyToPartColorCode(ByVal ToPart As String, ByVal ColorCode As Integer) As RenleTro.GalaxyTRACK.AIM.PartDetailRecord Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.GetPaintRecordbyToPartColorCode
            Return MyBase.Channel.GetPaintRecordbyToPartColorCode(ToPart, ColorCode)
        End Function
        
        Public Function GetPaintRecordbyFromPartColorCode(ByVal FromPart As String, ByVal ColorCode As Integer) As RenleTro.GalaxyTRACK.AIM.PartDetailRecord Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.GetPaintRecordbyFromPartColorCode
            Return MyBase.Channel.GetPaintRecordbyFromPartColorCode(FromPart, ColorCode)
        End Function
        
        ''' <summary>
        ''' Each whole-table call returns its array in one message, so the size of a table is
        ''' limited by the binding's maximum received message size.
        ''' </summary>
        Public Function GetPaintTable() As RenleTro.GalaxyTRACK.AIM.PartDetailRecord() Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.GetPaintTable
            Return MyBase.Channel.GetPaintTable
        End Function
        
        Public Function GetProcessCodesTable() As RenleTro.GalaxyTRACK.AIM.ProcessCodesRecord() Implements RenleTro.GalaxyTRACK.AIM.IGalaxyTRACKData.GetProcessCodesTable
            Return MyBase.Channel.GetProcessCodesTable
        End Function
    End Class
End Namespace
