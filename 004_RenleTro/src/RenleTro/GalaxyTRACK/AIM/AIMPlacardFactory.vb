' Supplies one shared factory that, once Register runs, lets NonEPCTagFactory build AIMPlacard
' tags from Gen2 PC and EPC words or from a URN. Create builds the tag, then returns Nothing
' unless its raw AFI equals the AIM placard value.
Imports System.Text.RegularExpressions

Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.EPCC1G2

Namespace RenleTro.GalaxyTRACK.AIM

    <CLSCompliant(False)> Public Class AIMPlacardFactory : Inherits NonEPCTagSubFactory

        Protected Shared mInstance As New AIMPlacardFactory

        Protected Sub New()

        End Sub

        Public Shared ReadOnly Property Instance() As AIMPlacardFactory
            Get
                Return mInstance
            End Get
        End Property

        Public Shared Sub Register()
            NonEPCTagFactory.Register(mInstance)
        End Sub

        Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
            ' This constructor throws ArgumentException when the high byte of the first EPC word
            ' is not 4.
            Dim Tag As AIMPlacard = New AIMPlacard(Gen2PC, EPCData)
            If Not Me.IsValidAFI(Tag.RawAFI) Then Tag = Nothing
            Return Tag
        End Function

        Public Overrides Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
            ' Always uses the fixed 96-bit AIMPlacard size.
            Return Me.Create(AIMPlacard.NumBits, Gen2PC, EPCData)
        End Function

        Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
            Select Case AFI
                Case DsfidAfi.AimPlacard
                    Return True
            End Select
            Return False
        End Function

        Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
            ' Only the full urn form passes; the short "aim-placard:" form that
            ' ParseTagEncodingURI accepts is rejected here.
            Return Regex.IsMatch(Uri, AIMPlacard.UriRegexPatternTag)
        End Function

        Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
            Return AIMPlacard.ParseTagEncodingURI(Uri)
        End Function

    End Class

End Namespace
