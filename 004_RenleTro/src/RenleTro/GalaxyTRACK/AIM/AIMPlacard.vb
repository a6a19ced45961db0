Imports System.Text.RegularExpressions

Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.EPCC1G2
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.GalaxyTRACK.AIM.MelleLio

Namespace RenleTro.GalaxyTRACK.AIM

    ''' <summary>Represents an AIM placard tag.</summary>
    <CLSCompliant(False)> Public Class AIMPlacard : Inherits MelleLioTag : Implements IComparable(Of AIMPlacard), IEquatable(Of AIMPlacard)

#Region " Public Constants "

        ''' <summary>The default PC value to use when encoding AIMPlacard's.</summary>
        Public Const DefaultPC As UInt16 = 12551

        ''' <summary>The total number of bits in an AIMPlacard tag.</summary>
        Public Const NumBits As Integer = 96

        ''' <summary>The TDS compliant encoding scheme for an AIMPlacard tag.</summary>
        ''' <remarks>Encoding schemes are case sensitive.</remarks>
        Public Const EncodingScheme As String = "AIM-Placard"

        ''' <summary>Defines the UriTagType value for an AIMPlacard.</summary>
        Public Const UriTagType As String = "aim-placard"

        ''' <summary>The regular expression pattern prefix for a tag encoding in urn format.</summary>
        Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:aim-placard:"

        ''' <summary>
        ''' The header must be the literal digit 4, matching MinHeaderValue and MaxHeaderValue, so
        ''' the URN check and the field range check agree.
        ''' </summary>
        Private Const strHeaderCode As String = "(4)"

        ''' <summary>
        ''' The sub-header must be the literal digit 0, matching MinSubHeaderValue and
        ''' MaxSubHeaderValue.
        ''' </summary>
        Private Const strSubHeaderCode As String = "(0)"

        ''' <summary>
        ''' Accepts decimal 1 to 65535 with no leading zeros, the same range as MinColorCode to
        ''' MaxColorCode. "65535" matches, while "0", "007" and "65536" do not.
        ''' </summary>
        Private Const strColorCodeRange As String = "([1-9]|[1-9][0-9]{1,3}|[1-5][0-9]{4}|6[0-4][0-9]{3}|65[0-4][0-9]{2}|655[0-2][0-9]|6553[0-5])"

        ''' <summary>The regular expression pattern for an AIMPlacard tag body.</summary>
        Public Const UriRegexPatternTagBody As String _
            = strHeaderCode & "\." _
            & strSubHeaderCode & "\." _
            & strColorCodeRange

        ''' <summary>The regular expression pattern for a tag encoding in full urn format.</summary>
        Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"

        ''' <summary>The regular expression pattern for a tag encoding in short urn format.</summary>
        Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":" & "(?-i)" & UriRegexPatternTagBody & "$"

        ''' <summary>The minimum header byte value for an AIMPlacard tag.</summary>
        Public Const MinHeaderValue As Byte = 4

        ''' <summary>The maximum header byte value for an AIMPlacard tag.</summary>
        Public Const MaxHeaderValue As Byte = 4

        ''' <summary>The minimum subheader byte value for an AIMPlacard tag.</summary>
        Public Const MinSubHeaderValue As Byte = 0

        ''' <summary>The maximum subheader byte value for an AIMPlacard tag.</summary>
        Public Const MaxSubHeaderValue As Byte = 0

        ''' <summary>The minimum color code value for an AIMPlacard tag.</summary>
        Public Const MinColorCode As UInt16 = 1

        ''' <summary>The maximum color code value for an AIMPlacard tag.</summary>
        Public Const MaxColorCode As UInt16 = 65535

#End Region

#Region " Public Properties "

        Public Property HeaderCode() As Byte
            Get
                ' Field layout is header 0-8, sub-header 8-16, color code 16-32 and reserved
                ' 32-80. The offsets must stay contiguous with no overlap and cover the 80 bits of
                ' the five EPC words.
                Return CByte(Me.GetFieldValue("Header Code", 0, 8, MinHeaderValue, MaxHeaderValue))
            End Get
            Set(ByVal value As Byte)
                Me.SetFieldValue("Header Code", 0, 8, MinHeaderValue, MaxHeaderValue, value)
            End Set
        End Property

        Public Property SubHeaderCode() As Byte
            Get
                Return CByte(Me.GetFieldValue("Sub Header Code", 8, 8, MinSubHeaderValue, MaxSubHeaderValue))
            End Get
            Set(ByVal value As Byte)
                Me.SetFieldValue("Sub Header Code", 8, 8, MinSubHeaderValue, MaxSubHeaderValue, value)
            End Set
        End Property

        Public Property ColorCode() As UInt16
            Get
                ' The bounds passed are the full UInt16 range except zero.
                Return CUShort(Me.GetFieldValue("Color Code", 16, 16, MinColorCode, MaxColorCode))
            End Get
            Set(ByVal value As UInt16)
                Me.SetFieldValue("Color Code", 16, 16, MinColorCode, MaxColorCode, value)
            End Set
        End Property

        Public Property Reserved() As UInt64
            Get
                ' 281474976710655 is 2^48 - 1, the largest value that fits the 48-bit width.
                Return Me.GetFieldValue("Reserved", 32, 48, 0UL, 281474976710655UL)
            End Get
            Set(ByVal value As UInt64)
                Me.SetFieldValue("Reserved", 32, 48, 0UL, 281474976710655UL, value)
            End Set
        End Property

#End Region

#Region " Public Methods "

        Public Overrides Function GetEncodingString() As String

            Return String.Format(UriRegexPatternPrefix & "{0}.{1}.{2}", Me.HeaderCode, Me.SubHeaderCode, Me.ColorCode)

        End Function

        ''' <summary>
        ''' An object that is not a MelleLioTag is passed on as Nothing.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            Return CompareTagsOfSameType(Me, TryCast(obj, MelleLioTag))
        End Function

        Public Overloads Function CompareTo(ByVal other As AIMPlacard) As Integer Implements System.IComparable(Of AIMPlacard).CompareTo
            Return CompareTagsOfSameType(Me, other)
        End Function

        Public Overloads Function Equals(ByVal other As AIMPlacard) As Boolean Implements System.IEquatable(Of AIMPlacard).Equals
            ' Equal means the shared ordering comparison returns EqualTo.
            Return CompareTagsOfSameType(Me, other) = CompareResult.EqualTo
        End Function

        Public Shared Shadows Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
            Return MelleLioTag.Compare(v1, v2)
        End Function

#End Region

#Region " Public Shared Methods "

        Public Shared Function TryConvertTagDataToAIMPlacard(ByVal Data() As UInt16) As AIMPlacard
            If Data Is Nothing Then Return Nothing
            ' One PC word plus five EPC words gives 96 bits. Any other length returns Nothing
            ' instead of throwing.
            If Data.Length <> 6 Then Return Nothing 'Each element is 16 bits.
            Dim Gen2PC As UInt16 = Data(0)
            Dim EPCData() As UInt16 = ArrayEx.GetSubset(Data, 1, 5) 'Get the next 5 elements.
            Return TryConvertTagDataToAIMPlacard(Gen2PC, EPCData)
        End Function

        Public Shared Function TryConvertTagDataToAIMPlacard(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As AIMPlacard
            If EPCData Is Nothing Then Return Nothing
            If EPCData.Length <> 5 Then Return Nothing '80-bits of EPC data.
            ' TryCast yields Nothing when the data decodes to some other non-EPC tag type.
            Return TryCast(AIMPlacard.ConvertTagDataToNonEPC(Gen2PC, EPCData), AIMPlacard)
        End Function

        Public Shared Function TryConvertRawURItoAIMPlacard(ByVal RawURI As String) As AIMPlacard
            If String.IsNullOrEmpty(RawURI) Then Return Nothing
            Return TryCast(AIMPlacard.ConvertRawURIToNonEPC(RawURI), AIMPlacard)
        End Function

        Public Shared Function TryConvertTagHexToAIMPlacard(ByVal HexString As String) As AIMPlacard
            If String.IsNullOrEmpty(HexString) Then Return Nothing
            Return TryCast(AIMPlacard.ConvertTagHexToNonEPC(HexString), AIMPlacard)
        End Function

        Public Shared Shadows Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
            Try
                ' The PC and each EPC word become four hex digits each, so PC 12551 gives "3107".
                Dim TagHex As String = Gen2PC.ToString("X4") & ArrayEx.AsString(EPCData, "X4", "")
                Dim Encoding As EPCEncoding = Nothing
                ' The Boolean result is ignored. The caller gets whatever Encoding holds after the
                ' call, and any exception gives Nothing.
                TryConvertHexToEPCEncoding(TagHex, Encoding)
                Return Encoding
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Shared Shadows Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
            Try
                Dim Encoding As EPCEncoding = Nothing
                TryConvertHexToEPCEncoding(TagHex, Encoding)
                Return Encoding
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Shared Shadows Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
            Try
                Dim Encoding As EPCEncoding = Nothing
                EPCEncoding.TryConvertRawURIToEncoding(RawURI, Encoding)
                Return Encoding
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

#End Region

#Region " EPC Encoding "

        ''' <summary>
        ''' Takes the full or short URN. The prefix is matched case-insensitively and the body
        ''' case-sensitively. Text matching neither form throws ArgumentException.
        ''' </summary>
        Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As AIMPlacard

            'First we need to add the urn prefix if only the short form is given.
            If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then Uri = UriMelleLioTagTypePrefix & Uri

            ' After the prefix is added, splitting on ':' puts the body at index 4. For example,
            ' "aim-placard:4.0.12" gives "4.0.12".
            If Regex.Match(Uri, UriRegexPatternTag).Success Then

                'Split the tag body out of the URI, then split its fields.
                Dim TagBody As String = Uri.Split(":"c)(4)
                Dim Fields() As String = TagBody.Split("."c)
                ' The regex has already pinned these to 4 and 0, so the string-to-number
                ' conversions cannot fail.
                Dim HeaderCode As Byte = Fields(0)
                Dim SubHeaderCode As Byte = Fields(1)
                ' The regex limits this to 1..65535, so the conversion to UInt16 cannot overflow.
                Dim ColorCode As UInt16 = Fields(2)

                Try

                    Return New AIMPlacard(ColorCode)

                Catch ex As Exception
                    Throw ex
                End Try

            Else
                Throw New ArgumentException(EncodingScheme, Uri)
            End If

        End Function

        ''' <summary>
        ''' Any parse failure gives False with Tag set to Nothing, and never throws.
        ''' </summary>
        Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As AIMPlacard) As Boolean
            Try
                Tag = ParseTagEncodingURI(Str)
                Return True
            Catch ex As Exception
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' All three checks must pass: the GTIN96 user memory state, the AFI present flag, and the
        ''' AFI byte.
        ''' </summary>
        Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean
            Dim PCState As PartialWordUserMemoryState = PCBits.GetUserMemoryState(Gen2PC)
            If PCState <> PartialWordUserMemoryState.GTIN96 Then Return False
            If Not ProtocolControl.IsAFIPresent(Gen2PC) Then Return False 'Make sure the AFI present flag is set.
            ' The AFI is the most significant byte of the PC.
            Return MSByte.GetMSByte(Gen2PC) = DsfidAfi.AimPlacard
        End Function

#End Region

#Region " MelleLioTag Overrides "

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return EncodingScheme
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriTagType() As String
            Get
                Return UriTagType
            End Get
        End Property

#End Region

#Region " Constructors "

        Public Sub New(ByVal ColorCode As UInt16)

            ' The 4 and 0 match the only header and sub-header values the field ranges allow.
            MyBase.New(NumBits, DsfidAfi.AimPlacard, MinHeaderValue, MinSubHeaderValue)
            ' Goes through the property so the 1..65535 bounds apply, which means a color code of
            ' 0 is outside them.
            Me.ColorCode = ColorCode

        End Sub

        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            ' Data whose header code (the most significant byte of the first EPC word) is not 4
            ' is rejected with ArgumentException before the tag is initialized.
            Dim Part As Byte = MSByte.GetMSByte(EPCData(0))
            If Part <> MinHeaderValue Then Throw New ArgumentException(String.Format("The header code of the EPC data must equal 4, not {1}. Gen2PC: {0}.", Gen2PC, Part), "EPCData")
            Me.Initialize(NumBits, Gen2PC, EPCData)
        End Sub

#End Region

    End Class

End Namespace
