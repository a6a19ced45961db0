' Builds and recognizes AIM96 non-EPC tags through one shared factory instance, which Register
' passes to NonEPCTagFactory.RegisterTypeFactory. Create turns Gen2 protocol-control and EPC words
' into an AIM96 and keeps it only when its AFI lies in 8 to 15. StringTable loads a byte payload
' from an embedded resource in its shared constructor and reads length-prefixed UTF-16 strings
' from it, such as the URI prefix checked by IsValidTagEncoding.
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro
Imports Singletons
Namespace RenleTro.GalaxyTRACK.AIM
<System.CLSCompliant(False)> _
Public Class AIM96Factory
	Inherits NonEPCTagSubFactory
	#Region " Singleton "
	Protected Sub New()
	End Sub
	Public Shared ReadOnly Property Instance() As AIM96Factory
		Get
			Return mInstance
		End Get
	End Property
	''' <summary>
	''' Created during type initialization; the protected constructor leaves Instance as the way to
	''' reach it.
	''' </summary>
	Protected Shared mInstance As AIM96Factory = New AIM96Factory
	#End Region

	#Region " Members "
	Public Shared Sub Register()
		NonEPCTagFactory.RegisterTypeFactory(mInstance)
	End Sub
	Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
		Select Case AFI
			' Inclusive range, so 7 and 16 are rejected.
			Case 8I To 15I
				Return True
			Case Else
				Return False
		End Select
	End Function

	Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
		Return Uri.StartsWith(StringTable.ReadPrefixedString(3108))
	End Function

	Public Overrides Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
		' Takes the bit count from a fixed resource value and delegates to the three-argument
		' overload.
		Return Create(CInt(ResourceBlob.ReadInt32(1696)), Gen2PC, EPCData)
	End Function

	Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
		Dim retTag As AIM96 = New AIM96(Gen2PC, EPCData)
		' Returns Nothing for an out-of-range AFI, so callers must check the result.
		If Not IsValidAFI(retTag.AFI) Then
			retTag = Nothing
		End If
		Return retTag
	End Function

	Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
		Return AIM96.ParseTagEncodingUri(Uri)
	End Function
	#End Region
End Class
End Namespace
Namespace Singletons
Friend NotInheritable Class StringTable
    Friend Shared ReadOnly Payload As Byte()
    Shared Sub New()
        If Payload Is Nothing Then
            Dim name As String = "Tm9ydGhlcm5BcGV4LkdhbGF4eVRSQUNLLkFJTSQ="
            Dim bytes As Byte() = Convert.FromBase64String(name)
            name = System.Text.Encoding.UTF8.GetString(bytes, 0, bytes.Length)
            Dim stream As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(name)
            Payload = ProtectedResourceReader.ReadProtectedBytesSafe(97L, stream)
        End If
    End Sub
    Friend Shared Function ReadPrefixedString(ByVal offset As Int32) As String
        Dim lent As Int32 = 0
        ' The high bits of the first byte select the prefix size: 0 gives one byte (0 to 127), 10
        ' gives two bytes (e.g. 0x81 0x02 is 258), and 11 gives four bytes.
        If ((Payload(offset) And &H80) = 0) Then
            lent = Payload(offset)
            offset += 1
        ElseIf ((Payload(offset) And &H40) = 0) Then
            lent = ((Payload(offset) And &H7F) << 8)
            lent = lent Or Payload(offset + 1)
            offset += 2
        Else
            lent = ((Payload(offset) And &H3F) << 24)
            lent = lent Or (CInt(Payload(offset + 1)) << 16)
            lent = lent Or (CInt(Payload(offset + 2)) << 8)
            lent = lent Or Payload(offset + 3)
            offset += 4
        End If
        If lent < 1 Then Return String.Empty
        ' The length counts bytes, and each UTF-16 character takes two of them.
        Dim result As String = System.Text.Encoding.Unicode.GetString(Payload, offset, lent)
        Return String.Intern(result)
    End Function

End Class
End Namespace
