' Wraps a WCF duplex channel to the host service. Each constructor passes its callback
' InstanceContext and endpoint choice straight to DuplexClientBase. Each service method forwards
' to the typed Channel without adding handling. Callbacks from the service reach whatever object
' the InstanceContext wraps. Exceptions from the channel, including a failed open on the first
' call, reach the caller.
Option Strict On
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.ServiceModel
Imports RenleTro.GalaxyTrack.Midalor

Public Class GalaxyTrackHostClient
    Inherits DuplexClientBase(Of IGalaxyTrackHostService)
    Implements IGalaxyTrackHostService

    Public Sub New(ByVal callbackInstance As InstanceContext)
        MyBase.New(callbackInstance)
    End Sub

    ''' <summary>
    ''' endpointConfigurationName picks an endpoint section from the application configuration by
    ''' name.
    ''' </summary>
    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String)
        MyBase.New(callbackInstance, endpointConfigurationName)
    End Sub

    ''' <summary>
    ''' remoteAddress overrides the address of the named configuration while keeping its binding.
    ''' </summary>
    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(callbackInstance, binding, remoteAddress)
    End Sub

    Public Function GetAllStations() As System.Collections.Generic.List(Of StationInfo) Implements IGalaxyTrackHostService.GetAllStations
        Return MyBase.Channel.GetAllStations
    End Function

    Public Function GetVersion() As String Implements IGalaxyTrackHostService.GetVersion
        Return MyBase.Channel.GetVersion
    End Function

    Public Sub SetLogLevel(ByVal Level As Integer) Implements IGalaxyTrackHostService.SetLogLevel
        MyBase.Channel.SetLogLevel(Level)
    End Sub

    Public Sub Subscribe() Implements IGalaxyTrackHostService.Subscribe
        MyBase.Channel.Subscribe()
    End Sub

    Public Sub Unsubscribe() Implements IGalaxyTrackHostService.Unsubscribe
        MyBase.Channel.Unsubscribe()
    End Sub

    ''' <summary>
    ''' Returns the service's Boolean unchanged; CoreUIControl discards it.
    ''' </summary>
    Public Function UpdateStationList() As Boolean Implements IGalaxyTrackHostService.UpdateStationList
        Return MyBase.Channel.UpdateStationList
    End Function
End Class
