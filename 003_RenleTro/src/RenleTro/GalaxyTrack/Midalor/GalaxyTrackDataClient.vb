' Gives a typed client for the IGalaxyTrackData service contract through WCF's ClientBase. Each
' operation forwards its arguments unchanged to MyBase.Channel, the channel proxy that ClientBase
' builds from the chosen endpoint. It returns the service's reply object: a StationReply or
' SalesDataReply carrying the inherited CoreMessage time, error code and message, or a plain
' version string. The constructors only decide how that endpoint is found: from configuration,
' from configuration with an overriding address, or from a binding and address given in code.
Option Strict On
Option Explicit On


Namespace RenleTro.GalaxyTrack.Midalor

    Public Class GalaxyTrackDataClient
        Inherits System.ServiceModel.ClientBase(Of RenleTro.GalaxyTrack.Midalor.IGalaxyTrackData)
        Implements RenleTro.GalaxyTrack.Midalor.IGalaxyTrackData

        ''' <summary>
        ''' With no arguments, ClientBase takes the endpoint for this contract from the application
        ''' configuration.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub

        ''' <summary>
        ''' The address string replaces the address stored in the named endpoint configuration; the
        ''' other settings still come from configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        ''' <summary>
        ''' Binding and address are supplied in code, so this form needs no endpoint configuration
        ''' entry.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function GetVersion() As String Implements RenleTro.GalaxyTrack.Midalor.IGalaxyTrackData.GetVersion
            Return MyBase.Channel.GetVersion
        End Function

        ''' <summary>
        ''' Sends the station state as four separate values; SetStationStatus_v2 sends the same kind
        ''' of state as one StationStatus object, which also carries IsOnLine.
        ''' </summary>
        Public Function SetStationStatus(ByVal UpTime As System.TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As RenleTro.GalaxyTrack.Midalor.StationReply Implements RenleTro.GalaxyTrack.Midalor.IGalaxyTrackData.SetStationStatus
            Return MyBase.Channel.SetStationStatus(UpTime, IsEnabled, IsRunning, ReaderOnLine)
        End Function

        Public Function SetStationStatus_v2(ByVal Status As RenleTro.GalaxyTrack.Midalor.StationStatus) As RenleTro.GalaxyTrack.Midalor.StationReply Implements RenleTro.GalaxyTrack.Midalor.IGalaxyTrackData.SetStationStatus_v2
            Return MyBase.Channel.SetStationStatus_v2(Status)
        End Function

        Public Function LogTagObservation(ByVal TagObs As RenleTro.GalaxyTrack.Midalor.TagObservation) As RenleTro.GalaxyTrack.Midalor.StationReply Implements RenleTro.GalaxyTrack.Midalor.IGalaxyTrackData.LogTagObservation
            Return MyBase.Channel.LogTagObservation(TagObs)
        End Function

        Public Function StationLogOn() As RenleTro.GalaxyTrack.Midalor.StationReply Implements RenleTro.GalaxyTrack.Midalor.IGalaxyTrackData.StationLogOn
            Return MyBase.Channel.StationLogOn
        End Function

        Public Function StationLogOff() As RenleTro.GalaxyTrack.Midalor.StationReply Implements RenleTro.GalaxyTrack.Midalor.IGalaxyTrackData.StationLogOff
            Return MyBase.Channel.StationLogOff
        End Function

        ''' <summary>
        ''' IsDuplicate is ByRef, so the service's answer is written back into the caller's
        ''' variable. The returned StationReply reports separately whether the call itself failed.
        ''' </summary>
        Public Function IsSerialNumberDuplicate(ByVal CustomerNbr As String, ByVal SerialNumber As String, ByRef IsDuplicate As Boolean) As RenleTro.GalaxyTrack.Midalor.StationReply Implements RenleTro.GalaxyTrack.Midalor.IGalaxyTrackData.IsSerialNumberDuplicate
            Return MyBase.Channel.IsSerialNumberDuplicate(CustomerNbr, SerialNumber, IsDuplicate)
        End Function

        Public Function GetSalesData(ByVal ShopOrder As String) As RenleTro.GalaxyTrack.Midalor.SalesDataReply Implements RenleTro.GalaxyTrack.Midalor.IGalaxyTrackData.GetSalesData
            Return MyBase.Channel.GetSalesData(ShopOrder)
        End Function
    End Class
End Namespace
