Imports System.ComponentModel
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports RenleTro.GalaxyTrack.Midalor
Imports RenleTro.RFID.EPCglobal.TDS
Imports Xunit

''' <summary>
''' Station library (003): jobs 9-12 and the rules they rest on. No licence exists here, so every
''' licensed type ends at the provider's refusal; that is the expected result.
''' </summary>
Public Class StationLibraryTests

    Private Shared ReadOnly StationLibrary As Reflection.Assembly = GetType(StationReply).Assembly

    ''' <summary>
    ''' Job 12, and jobs 9-11 at their entries: each licensed type is refused by the provider's own
    ''' search (LicenseException for that type, with the provider's message, a hidden string that is
    ''' only the placeholder of its number), and the program's own entry into the type ends at its
    ''' shared constructor's check, every time it is tried.
    ''' </summary>
    <Theory>
    <InlineData("RenleTro.GalaxyTrack.Midalor.HostControl")>
    <InlineData("RenleTro.GalaxyTrack.Midalor.TagObservation")>
    <InlineData("RenleTro.GalaxyTrack.Midalor.MelleLio.MelleLioTag")>
    <InlineData("RenleTro.GalaxyTrack.Midalor.MIDALOR96A")>
    <InlineData("RenleTro.GalaxyTrack.Midalor.MIDALOR96Factory")>
    <InlineData("RenleTro.GalaxyTrack.Midalor.MIDALOR96AFactory")>
    <InlineData("TagObservationStorage.TagObservationStore")>
    <InlineData("TagObservationStorage.TagObservationStore+SqlCeTagDatabase")>
    Public Sub LicensedType_IsRefusedByTheProvider_AndItsEntryEndsAtTheCheck(typeName As String)
        Dim licensed As Type = StationLibrary.GetType(typeName, True)

        Dim refusal = Assert.Throws(Of LicenseException)(Sub() LicenseManager.Validate(licensed))
        Assert.Same(licensed, refusal.LicensedType)
        Assert.Equal("#13310", refusal.Message)

        For attempt As Integer = 1 To 2
            Dim failed = Assert.Throws(Of TypeInitializationException)(EntryOf(licensed))
            Assert.Contains(failed.TypeName, {licensed.FullName, licensed.Name}) ' Mono names nested types briefly
            Assert.IsType(Of LicenseException)(failed.InnerException)
        Next
    End Sub

    ''' <summary>How the program first reaches each licensed type.</summary>
    Private Shared Function EntryOf(licensed As Type) As Action
        Select Case licensed.Name
            Case "HostControl" : Return Sub() GC.KeepAlive(New HostControl(New Uri("http://127.0.0.1:1/GalaxyTrackData")))
            Case "TagObservation" : Return Sub() GC.KeepAlive(New TagObservation())
            Case "MelleLioTag" : Return Sub() GC.KeepAlive(New MIDALOR96(MIDALOR96.FilterValues.SingleItem, "ABC", 42UI))
            Case "MIDALOR96A" : Return Sub() GC.KeepAlive(New MIDALOR96A(MIDALOR96A.FilterValues.SingleItem, 5, "AB", 42UL))
            Case "MIDALOR96Factory" : Return Sub() MIDALOR96Factory.Register()
            Case "MIDALOR96AFactory" : Return Sub() MIDALOR96AFactory.Register()
            Case Else
                ' The store and its database are Friend and made only by HostControl, which stops at
                ' its own check first; their shared constructors are run directly.
                Return Sub() RuntimeHelpers.RunClassConstructor(licensed.TypeHandle)
        End Select
    End Function

    ''' <summary>
    ''' Job 10, the MIDALOR-96 URI grammar the tag factory parses with: a URI it accepts (long or
    ''' short form, scheme in any case, a prefix holding a period or colon) reaches the tag's
    ''' constructor and so the licence check; one it rejects ends at EPCUriInvalidException before
    ''' any tag is made.
    ''' </summary>
    <Theory>
    <InlineData("urn:mellelio:tag:midalor-96:0.ABC.000042", True)>
    <InlineData("MIDALOR-96:2.A.999999", True)>
    <InlineData("urn:mellelio:tag:midalor-96:0.A.B.000042", True)>
    <InlineData("midalor-96:1.A:B.000042", True)>
    <InlineData("urn:mellelio:tag:midalor-96:4.ABC.000042", False)>
    <InlineData("urn:mellelio:tag:midalor-96:0.ABCD.000042", False)>
    <InlineData("urn:mellelio:tag:midalor-96:0.ABC.000000", False)>
    <InlineData("urn:mellelio:tag:midalor-96:0.ABC.42", False)>
    <InlineData("urn:mellelio:tag:midalor-96a:0.5.AB.42", False)>
    Public Sub Midalor96Uri_AcceptedReachesTheTagsLicenceCheck_RejectedIsInvalid(uri As String, accepted As Boolean)
        If accepted Then
            Dim failed = Assert.Throws(Of TypeInitializationException)(Sub() MIDALOR96.ParseTagEncodingURI(uri))
            Assert.IsType(Of LicenseException)(failed.InnerException)
        Else
            Assert.Throws(Of EPCUriInvalidException)(Sub() MIDALOR96.ParseTagEncodingURI(uri))
        End If
    End Sub

    ''' <summary>
    ''' Job 10: a MIDALOR-96 protocol control word is valid only with the AFIs that the tag's
    ''' constructor and factory take (8 to 10, filter values 0 to 2).
    ''' </summary>
    <Fact>
    Public Sub Midalor96Gen2PC_IsValidOnlyWithTheAFIsTheTagTakes()
        For afi As Integer = 0 To 255
            Assert.Equal(afi >= 8 AndAlso afi <= 10, MIDALOR96.IsValidGen2PC(Functions.EncodeProtocolControl(6, True, CByte(afi))))
        Next
    End Sub

    ''' <summary>
    ''' The reply rules of the station link and the core: 0 is Success, every other code is an
    ''' error, and only the transmission code (RecvError, the last) is a transmission error.
    ''' </summary>
    <Fact>
    Public Sub CoreMessage_IsErrorAndIsTxError_FollowTheErrorCode()
        For Each code As ErrorCode In [Enum].GetValues(GetType(ErrorCode))
            Dim reply As New StationReply(code, "reply")
            Assert.Equal(code <> ErrorCode.Success, reply.IsError)
            Assert.Equal(code = ErrorCode.RecvError, reply.IsTxError)
        Next
    End Sub

    ''' <summary>
    ''' StationStatus.Copy carries every field (StationControl and the station manager copy a status
    ''' before marking it offline), and Compare sees a change in any single field.
    ''' </summary>
    <Fact>
    Public Sub StationStatus_CopyCarriesEveryField_AndCompareSeesAnyChange()
        Dim source As New StationStatus(TimeSpan.FromMinutes(5), True, True, True)
        Dim copied As New StationStatus()
        copied.Copy(source)
        Assert.True(copied = source)

        Dim changes As Action(Of StationStatus)() = {
            Sub(s) s.UpTime = TimeSpan.Zero, Sub(s) s.IsOnLine = False, Sub(s) s.IsEnabled = False,
            Sub(s) s.IsRunning = False, Sub(s) s.ReaderIsOnline = False}
        For Each change In changes
            Dim other As New StationStatus()
            other.Copy(source)
            change(other)
            Assert.True(other <> source)
        Next
    End Sub

    ''' <summary>
    ''' Job 9 behind its check: HostUriClient is HostControl's link to the station endpoint (Friend,
    ''' so reached by name; HostControl itself stops at the licence check). While the endpoint
    ''' answers, calls succeed and the duplicate flag and the sales serial range come back; once it
    ''' is gone, calls fail with RecvError and LastCallSucceeded turns False, which is what makes
    ''' HostControl store observations and log on again.
    ''' </summary>
    <Fact>
    Public Sub HostUriClient_TracksWhetherTheStationEndpointAnswers()
        Dim address As New Uri("http://127.0.0.1:18733/GalaxyTrackData")
        Dim host As New ServiceHost(GetType(FakeStationEndpoint))
        host.AddServiceEndpoint(GetType(IGalaxyTrackData), New BasicHttpBinding(), address)
        Dim client As Object = Activator.CreateInstance(StationLibrary.GetType("ServiceProxies.HostUriClient", True), address)
        Try
            host.Open()
            Assert.True(client.StationLogOn())
            Assert.True(client.LastCallSucceeded)
            Dim isDuplicate As Boolean = False
            Assert.True(client.IsSerialNumberDuplicate("C1", "DUP-1", isDuplicate))
            Assert.True(isDuplicate)
            Dim sales As SalesDataReply = client.GetSalesData("SO-7")
            Assert.False(sales.IsError)
            Assert.Equal("SO-7 000100..000199", sales.SalesOrder & " " & sales.BeginSN & ".." & sales.EndSN)
        Finally
            host.Abort()
        End Try

        Assert.False(client.StationLogOn())
        Assert.False(client.LastCallSucceeded)
        Dim lost As SalesDataReply = client.GetSalesData("SO-7")
        Assert.Equal(ErrorCode.RecvError, lost.ErrCode)
        Assert.True(lost.IsTxError)
    End Sub

    ''' <summary>A station endpoint of the core for the link test: every call succeeds.</summary>
    Public Class FakeStationEndpoint
        Implements IGalaxyTrackData

        Public Function IsSerialNumberDuplicate(CustomerNbr As String, SerialNumber As String, ByRef IsDuplicate As Boolean) As StationReply Implements IGalaxyTrackData.IsSerialNumberDuplicate
            IsDuplicate = SerialNumber.StartsWith("DUP")
            Return New StationReply()
        End Function
        Public Function GetSalesData(ShopOrder As String) As SalesDataReply Implements IGalaxyTrackData.GetSalesData
            Return New SalesDataReply("C1", ShopOrder, "000100", "000199", "AB")
        End Function
        Public Function GetVersion() As String Implements IGalaxyTrackData.GetVersion
            Return "1.0"
        End Function
        Public Function SetStationStatus(UpTime As TimeSpan, IsEnabled As Boolean, IsRunning As Boolean, ReaderOnLine As Boolean) As StationReply Implements IGalaxyTrackData.SetStationStatus
            Return New StationReply()
        End Function
        Public Function SetStationStatus_v2(Status As StationStatus) As StationReply Implements IGalaxyTrackData.SetStationStatus_v2
            Return New StationReply()
        End Function
        Public Function LogTagObservation(TagObs As TagObservation) As StationReply Implements IGalaxyTrackData.LogTagObservation
            Return New StationReply()
        End Function
        Public Function StationLogOn() As StationReply Implements IGalaxyTrackData.StationLogOn
            Return New StationReply()
        End Function
        Public Function StationLogOff() As StationReply Implements IGalaxyTrackData.StationLogOff
            Return New StationReply()
        End Function
    End Class

End Class
