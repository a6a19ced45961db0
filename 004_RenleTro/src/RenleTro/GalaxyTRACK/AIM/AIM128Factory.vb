' Singleton factory that plugs AIM-128 decoding into the non-EPC tag factory: Register hands the
' shared instance to TDS.NonEPCTagFactory, and the overrides accept matching AFIs or URIs and
' build or parse AIM128 tags.
Imports RenleTro.RFID.EPCglobal

Namespace RenleTro.GalaxyTRACK.AIM

  <CLSCompliant(False)>
  Public Class AIM128Factory : Inherits TDS.NonEPCTagSubFactory
    ''' <summary>
    ''' Created once when the class is first used, so Instance and Register return the same object.
    ''' </summary>
    Protected Shared mInstance As AIM128Factory = New AIM128Factory()

    Protected Sub New()

    End Sub

    Public Shared ReadOnly Property Instance As AIM128Factory
      Get
        Return mInstance
      End Get
    End Property

    Public Shared Sub Register()
      TDS.NonEPCTagFactory.Register(mInstance)
    End Sub

    Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
      ' Both the NATO stock number and postal product number template AFIs count as AIM-128.
      Return AFI = TDS.NatoStockNumberTemplate.AFI OrElse AFI = TDS.PostalProductNumberTemplate.AFI
    End Function

    Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
      'Fastest just to test if begins with the URI
      Return Uri.StartsWith("urn:epc:id:nonepc:aim128:")
    End Function

    Overrides Function Create(ByVal Gen2PC As UShort, ByVal EPCData As UShort()) As TDS.NonEPCTag
      Return Create(TDS.NatoStockNumberTemplate.AFI, Gen2PC, EPCData)
    End Function

    Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData As UShort()) As TDS.NonEPCTag
      'At present we only know how to read AIM-128 encoded tags
      Dim aim As New AIM128(Gen2PC, EPCData)
      ' Data that does not decode to a valid AIM128 yields Nothing, not a partial tag.
      Return If(aim.IsValid, aim, Nothing)
    End Function

    Overrides Function ParseTagEncodingUri(ByVal Uri As String) As TDS.NonEPCTag
      Return AIM128.Parse(Uri)
    End Function
  End Class

End Namespace
