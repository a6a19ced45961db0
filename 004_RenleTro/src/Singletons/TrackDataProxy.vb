Option Strict On
Option Explicit On

Namespace Singletons
    ''' <summary>
    ''' Each call opens its own client, closes it on success and aborts it on failure, and then
    ''' records whether that call succeeded.
    ''' </summary>
    Friend NotInheritable Class TrackDataProxy
        Private _serviceUri As System.Uri
        Private _endpointAddress As System.ServiceModel.EndpointAddress
        Private _lastCallSucceeded As Boolean
        Private Const BindingConfigurationName As System.String = ("NetTcpBinding_IGalaxyTRACKData")
        ''' <summary>
        ''' Initializes a new instance of the <see cref="TrackDataProxy"/> class.
        ''' </summary>
        ''' <param name="serviceUri">The URL to the WCF service</param>
        Public Sub New(ByVal serviceUri As System.Uri)
            _lastCallSucceeded = False
            _serviceUri = serviceUri
            ' An array with upper bound -1 has zero elements, so the endpoint carries no extra
            ' address headers.
            _endpointAddress = New System.ServiceModel.EndpointAddress(_serviceUri, New System.ServiceModel.Channels.AddressHeader(-1) {})
            ' The flag starts out true, so it reads as connected until a call fails.
            _lastCallSucceeded = True
        End Sub
        ''' <summary>
        ''' Points the client at a new address of the WCF service
        ''' </summary>
        ''' <param name="serviceUri">The URL to the WCF service</param>
        Public Sub ChangeEndpoint(ByVal serviceUri As System.Uri)
            _serviceUri = serviceUri
            _endpointAddress = New System.ServiceModel.EndpointAddress(_serviceUri, New System.ServiceModel.Channels.AddressHeader(-1) {})
            ' Changing the address resets the flag to true, so a failure against the old address
            ' is no longer reported.
            _lastCallSucceeded = True
        End Sub
        ''' <summary>
        ''' Is the client connected to the server
        ''' </summary>
        ''' <returns><c>true</c> if the client successfully communicated with the server previously, <c>false</c> otherwise</returns>
        Public ReadOnly Property LastCallSucceeded() As System.Boolean
            Get
                Return _lastCallSucceeded
            End Get
        End Property
        ''' <summary>
        ''' Asks the service for a text reply
        ''' </summary>
        ''' <param name="text">Filled with the reply of the service, or with the reason for the failure in
        ''' English if the call failed</param>
        ''' <returns><c>true</c> if the check sucessfully completed, <c>false</c> otherwise</returns>
        Public Function TryFetchText(ByRef text As System.String) As System.Boolean
            Dim success As Boolean = False
            Dim client As RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient = Nothing
            Try
                ' A client is created for every call because a faulted WCF channel cannot be
                ' reused.
                client = New RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient(BindingConfigurationName, _endpointAddress)
                text = client.Ping()
                success = True
                ' Close runs after success is set, so if Close throws, the catch still turns the
                ' result into a failure and replaces the reply with the message below.
                client.Close()
            Catch ex As System.Exception
                ' The client is Nothing when its constructor threw. Abort is used because Close on
                ' a faulted channel throws again.
                If client IsNot Nothing Then
                    client.Abort()
                End If
                ' Every failure returns this same fixed message, whatever the exception was.
                text = ("Error checking for writable data store. This may be because the web service is unable to resolve an Internet address, if reported by the web service, or because the web service is not running. You may try to resolve the Internet address manually by contacting your system administrators. They should sort it as soon as possible. Ensure the web service is running. If you are testing don't forget to hit the Compile and Run button or hit F5.")
                success = False
            Finally
                client = Nothing
            End Try
            ' Only the most recent call decides the flag. One failure makes it false until a later
            ' call succeeds.
            _lastCallSucceeded = success
            Return success
        End Function
        ''' <summary>
        ''' Sends the client settings to the WCF service
        ''' </summary>
        ''' <param name="timeout">The time span to wait before timing the client out</param>
        ''' <returns><c>true</c> if the call succeeded, <c>false</c> otherwise</returns>
        Public Function InvokeWithTimeout(ByVal timeout As System.TimeSpan, ByVal useHmac As System.Boolean, ByVal useEncryption As System.Boolean, ByVal useCompression As System.Boolean) As System.Boolean
            Dim success As Boolean = False
            Dim client As RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient = Nothing
            Try
                client = New RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient(BindingConfigurationName, _endpointAddress)
                client.Configure(timeout, useHmac, useEncryption, useCompression)
                ' Success is set only after Close returns, so a failed close counts as a failed
                ' call.
                client.Close()
                success = True
            Catch ex As System.Exception
                If client IsNot Nothing Then
                    client.Abort()
                End If
                success = False
            Finally
                client = Nothing
            End Try
            _lastCallSucceeded = success
            Return success
        End Function
        ''' <summary>
        ''' Upload a new <see cref="RenleTro.GalaxyTRACK.AIM.TagObservation"/>
        ''' </summary>
        ''' <param name="observation">The <see cref="RenleTro.GalaxyTRACK.AIM.TagObservation"/> to notify the WCF service of</param>
        ''' <returns><c>true</c> if the <see cref="RenleTro.GalaxyTRACK.AIM.TagObservation"/> was sucessfully processed, <c>false</c> otherwise</returns>
        Public Function SubmitTagObservation(ByVal observation As RenleTro.GalaxyTRACK.AIM.TagObservation) As System.Boolean
            Dim success As Boolean = False
            Dim client As RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient = Nothing
            Try
                client = New RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient(BindingConfigurationName, _endpointAddress)
                ' The call succeeds only when IsError is False.
                success = Not client.SubmitTagObservation(observation).IsError
                client.Close()
            Catch ex As System.Exception
                If client IsNot Nothing Then
                    client.Abort()
                End If
                success = False
            Finally
                client = Nothing
            End Try
            _lastCallSucceeded = success
            Return success
        End Function
        ''' <summary>
        ''' Upload a new <see cref="RenleTro.GalaxyTRACK.AIM.HookObservation"/>
        ''' </summary>
        ''' <param name="observation">The <see cref="RenleTro.GalaxyTRACK.AIM.HookObservation"/> to notify the WCF service of</param>
        ''' <returns><c>true</c> if the <see cref="RenleTro.GalaxyTRACK.AIM.HookObservation"/> was sucessfully processed, <c>false</c> otherwise</returns>
        Public Function SubmitHookObservation(ByVal observation As RenleTro.GalaxyTRACK.AIM.HookObservation) As System.Boolean
            Dim success As Boolean = False
            Dim client As RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient = Nothing
            Try
                client = New RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient(BindingConfigurationName, _endpointAddress)
                success = Not client.SubmitHookObservation(observation).IsError
                client.Close()
            Catch ex As System.Exception
                If client IsNot Nothing Then
                    client.Abort()
                End If
                success = False
            Finally
                client = Nothing
            End Try
            _lastCallSucceeded = success
            Return success
        End Function
        ''' <summary>
        ''' Download a list of all known stations
        ''' </summary>
        ''' <returns>The <see cref="RenleTro.GalaxyTRACK.AIM.StationReply"/></returns>
        Public Function GetStationStatus() As RenleTro.GalaxyTRACK.AIM.StationReply
            Dim success As Boolean = False
            Dim client As RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient = Nothing
            Dim reply As RenleTro.GalaxyTRACK.AIM.StationReply = Nothing
            Try
                client = New RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient(BindingConfigurationName, _endpointAddress)
                ' The reply is returned even when IsError is set, so callers must check it. It is
                ' Nothing only if the call itself threw.
                reply = client.GetStationStatus()
                ' If the reply is Nothing, reading IsError throws, and the catch records the call
                ' as failed.
                success = Not reply.IsError
                ' If Close throws here, the flag becomes false, but the reply that was already
                ' received is still returned.
                client.Close()
            Catch ex As System.Exception
                If client IsNot Nothing Then
                    client.Abort()
                End If
                success = False
            Finally
                client = Nothing
            End Try
            _lastCallSucceeded = success
            Return reply
        End Function
        ''' <summary>
        ''' Download the station details
        ''' </summary>
        ''' <returns>The <see cref="RenleTro.GalaxyTRACK.AIM.StationReply"/></returns>
        Public Function GetStationDetails() As RenleTro.GalaxyTRACK.AIM.StationReply
            Dim success As Boolean = False
            Dim client As RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient = Nothing
            Dim reply As RenleTro.GalaxyTRACK.AIM.StationReply = Nothing
            Try
                client = New RenleTro.GalaxyTRACK.AIM.GalaxyTRACKDataClient(BindingConfigurationName, _endpointAddress)
                ' Same rules as GetStationStatus: the reply is returned as received, and the flag
                ' tracks IsError and any exception.
                reply = client.GetStationDetails()
                success = Not reply.IsError
                client.Close()
            Catch ex As System.Exception
                If client IsNot Nothing Then
                    client.Abort()
                End If
                success = False
            Finally
                client = Nothing
            End Try
            _lastCallSucceeded = success
            Return reply
        End Function
    End Class
End Namespace
