Imports System.ServiceModel
Imports RenleTro.GalaxyTrack.Midalor

Namespace ServiceProxies
    ''' <summary>
    ''' HostControl's link to the core's station endpoint (IGalaxyTrackData over basicHttpBinding)
    ''' at HostUri. Each call opens its own GalaxyTrackDataClient, closes it on success and aborts
    ''' it on failure, and then records whether that call succeeded.
    ''' </summary>
    <CLSCompliant(False)> _
    Friend NotInheritable Class HostUriClient
        Private ReadOnly mEndpointAddress As EndpointAddress
        Private mLastCallSucceeded As Boolean

        Public Sub New(ByVal HostUri As Uri)
            mEndpointAddress = New EndpointAddress(HostUri)
        End Sub

        ''' <summary>
        ''' True if the last call reached the host and its reply carried no error
        ''' </summary>
        Public ReadOnly Property LastCallSucceeded() As Boolean
            Get
                Return mLastCallSucceeded
            End Get
        End Property

        Public Function StationLogOn() As Boolean
            Return Not CallHost(Function(c) c.StationLogOn()).IsError
        End Function

        Public Function StationLogOff() As Boolean
            Return Not CallHost(Function(c) c.StationLogOff()).IsError
        End Function

        Public Function SetStationStatus(ByVal Status As StationStatus) As Boolean
            Return Not CallHost(Function(c) c.SetStationStatus_v2(Status)).IsError
        End Function

        Public Function LogTagObservation(ByVal TagObs As TagObservation) As Boolean
            Return Not CallHost(Function(c) c.LogTagObservation(TagObs)).IsError
        End Function

        ''' <returns>True if and only if the host could reply</returns>
        Public Function IsSerialNumberDuplicate(ByVal CustomerNbr As String, _
                                                ByVal SerialNumber As String, _
                                                ByRef IsDuplicate As Boolean) As Boolean
            Dim Duplicate As Boolean = False
            Dim Reply As StationReply = CallHost(Function(c) c.IsSerialNumberDuplicate(CustomerNbr, SerialNumber, Duplicate))
            IsDuplicate = Duplicate
            Return Not Reply.IsError
        End Function

        Public Function GetSalesData(ByVal ShopOrder As String) As SalesDataReply
            Return CallHost(Function(c) c.GetSalesData(ShopOrder))
        End Function

        ''' <summary>
        ''' Runs one operation on a new client. A call that fails in transmission gives a reply
        ''' with ErrorCode.RecvError and the exception's message.
        ''' </summary>
        Private Function CallHost(Of T As {CoreMessage, New})(ByVal Operation As Func(Of GalaxyTrackDataClient, T)) As T
            Dim Client As GalaxyTrackDataClient = Nothing
            Dim Reply As T
            Try
                Client = New GalaxyTrackDataClient(New BasicHttpBinding(), mEndpointAddress)
                Reply = Operation(Client)
                Client.Close()
            Catch ex As Exception
                If Client IsNot Nothing Then
                    Client.Abort()
                End If
                Reply = New T() With {.ErrCode = ErrorCode.RecvError, .ErrMsg = ex.Message}
            End Try
            mLastCallSucceeded = Not Reply.IsError
            Return Reply
        End Function
    End Class
End Namespace
