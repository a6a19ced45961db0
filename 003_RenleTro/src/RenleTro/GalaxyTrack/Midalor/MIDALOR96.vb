Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.EPCEncoding
Imports RenleTro.RFID.EPCglobal.TDS.Functions
Imports RenleTro.GalaxyTrack.Midalor.MelleLio
Imports RenleTro.Utility.ArrayEx

Imports System.Text.RegularExpressions

Namespace RenleTro.GalaxyTrack.Midalor

''' <summary>
''' Base class for all MIDALOR96 tag classes
''' </summary>
<CLSCompliant(False)>
Partial Public Class MIDALOR96
    Inherits MelleLioTag : Implements IComparable(Of MIDALOR96), IEquatable(Of MIDALOR96)

#Region "Constants"

    '''' <summary>
    '''' Total number of bits in the tag
    '''' </summary>
    Public Const NumBits As Integer = 96

    ''' <summary>
    ''' String that appears at the beginning of the EPC encoding URI
    ''' </summary>
    Public Const EncodingScheme As String = "MIDALOR-96"

    ''' <summary>
    ''' Midalor-96 specific string that distinguishes a tag from all other MelleLio tag types
    ''' </summary>
    Public Const UriTagType As String = "midalor-96"

    ''' <summary>
    ''' First part of the MIDALOR-96 tag URI
    ''' </summary>
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:" & UriTagType & ":"

    ''' <summary>
    ''' Part of the tag URI before the tag type; ParseTagEncodingURI puts it before a short URI
    ''' </summary>
    Public Const UriRegexPatternPrefixBase As String = UriMelleLioTagTypePrefix

    ''' <summary>
    ''' RegEx pattern that matches the filter value
    ''' </summary>
    Private Const FilterValuePattern As String = "[0-3]"

    ''' <summary>
    ''' RegEx pattern that matches all valid characters for a one, two, or three character serial number prefix.
    ''' </summary>
    Private Const SerialNumberPrefixPattern As String = "[\x20-\x7E]{1,3}"

    ''' <summary>
    ''' RegEx pattern that matches the serial number
    ''' </summary>
    Private Const SerialNumberPattern As String = "(00000[1-9]|0000[1-9][0-9]|000[1-9][0-9]{2}|00[1-9][0-9]{3}|0[1-9][0-9]{4}|[1-9][0-9]{5})"

    ''' <summary>
    ''' Second part of the tag URI
    ''' </summary>
    Public Const UriRegexPatternTagBody As String = _
FilterValuePattern & "\." & _
SerialNumberPrefixPattern & "\." & _
SerialNumberPattern

    ''' <summary>
    ''' Used for validating input strings
    ''' </summary>
    Public Const UriRegexPatternTag As String = "^(?i)" & URIRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"

    ''' <summary>
    ''' Search Pattern for the match of a short URI string.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = _
"^(?i)" & UriTagType & ":" & "(?-i)" & _
FilterValuePattern & "\." & _
SerialNumberPrefixPattern & "\." & _
SerialNumberPattern & "$"


    ''' <summary>
    ''' Values fit in three bits to match FilterValueToAFI; the URI pattern accepts only 0 to 3, so
    ''' 4 to 7 can be set in memory but never parsed from a URI.
    ''' </summary>
    Public Enum FilterValues As Byte


        ''' <summary>
        ''' Single item
        ''' </summary>
        SingleItem = 0

        ''' <summary>
        ''' Grouping
        ''' </summary>
        Grouping = 1

        ''' <summary>
        ''' Pallet
        ''' </summary>
        Pallet = 2

        ''' <summary>
        ''' Reserved
        ''' </summary>
        _Reserved_3 = 3

        ''' <summary>
        ''' Reserved
        ''' </summary>
        _Reserved_4 = 4

        ''' <summary>
        ''' Reserved
        ''' </summary>
        _Reserved_5 = 5

        ''' <summary>
        ''' Reserved
        ''' </summary>
        _Reserved_6 = 6

        ''' <summary>
        ''' Reserved
        ''' </summary>
        _Reserved_7 = 7
    End Enum

    ''' <summary>
    ''' Minimum filter value
    ''' </summary>
    Public Const MinFilterValue As Byte = 0

    ''' <summary>
    ''' Maximum filter value
    ''' </summary>
    Public Const MaxFilterValue As Byte = 7

    ''' <summary>
    ''' Minimum Ascii value for each character in the three character
    ''' serial number prefix field
    ''' </summary>
    Public Const MinSerialPrefixChar As Byte = &H20

    ''' <summary>
    ''' Maximum Ascii value for each character in the three character
    ''' serial number prefix field
    ''' </summary>
    Public Const MaxSerialPrefixChar As Byte = &H7F

    ''' <summary>
    ''' The maximum length of the serial number prefix field in chars
    ''' </summary>
    Public Const MaxSerialPrefixLength As Byte = 3

    ''' <summary>
    ''' Minimum value of the serial number
    ''' </summary>
    Public Const MinSerialNumberDigits As UInteger = 1

    ''' <summary>
    ''' Maximum value of the serial number
    ''' </summary>
    Public Const MaxSerialNumberDigits As UInteger = 999999UI

#End Region


#Region "Properties"

    Public Property FilterValue() As FilterValues
        Get
            Dim PrivateFilterValue As FilterValues
            PrivateFilterValue = AFIToFilterValue(AFI)
            ' Throws EPCFieldOutOfRangeException when higher AFI bits push the value above 7, so
            ' every caller of this getter can throw.
            ValidateFilterValue(PrivateFilterValue)
            Return PrivateFilterValue
        End Get
        Set(ByVal Value As FilterValues)
            ValidateFilterValue(Value)
            ' The whole protocol control word is rebuilt, not just its AFI: word count for 96
            ' bits, toggle bit set and AFI 8 Or filter value.
            mProtocolControl = FilterValueToGen2PC(Value)
        End Set
    End Property

    ''' <summary>
    ''' Bits 95 to 48 (48 bits) must be zero; minimum and maximum are both 0.
    ''' </summary>
    Public Property Reserved_1() As ULong
        Get
            Return GetEPCField(My.Resources.Reserved_1, 95, 48, 0UL, 0UL)
        End Get
        Set(ByVal value As ULong)
            SetEPCField(My.Resources.Reserved_1, 95, 48, 0UL, 0UL, value)
        End Set
    End Property

    ''' <summary>
    ''' Bits 47 to 24 hold three 8-bit characters.
    ''' </summary>
    Public Property SerialNumberPrefix() As String
        Get
            Return GetEPCField( _
                My.Resources.Serial_Number_Prefix, _
                47, 24, 8, _
                AddressOf DecodeSerialNumberPrefix)
        End Get
        Set(ByVal value As String)
            SetEPCField( _
                My.Resources.Serial_Number_Prefix, _
                47, 24, 8, _
                AddressOf EncodeSerialNumberPrefix, _
                value)
        End Set
    End Property

    ''' <summary>
    ''' Bits 23 to 0 could hold up to 16,777,215, but the value is limited to 1 to 999999 so it
    ''' always prints as six decimal digits.
    ''' </summary>
    Public Property SerialNumberDigits() As UInteger
        Get
            Return CType(GetEPCField( _
                My.Resources.Serial_Number_Digits, 23, 0, _
                MinSerialNumberDigits, MaxSerialNumberDigits), UInteger)
        End Get
        Set(ByVal value As UInteger)
            SetEPCField(My.Resources.Serial_Number_Digits, 23, 0, _
                MinSerialNumberDigits, MaxSerialNumberDigits, value)
        End Set
    End Property

    ''' <summary>
    ''' Bits 47 to 0, i.e. the prefix and the digits read together as one 48-bit number.
    ''' </summary>
    Public ReadOnly Property UniqueId() As ULong
        Get
            Return GetEPCField(My.Resources.Unique_ID, 47, 0)
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String
        Get
            Return String.Format(My.Resources.Serial_Number_Format, _
                SerialNumberPrefix, SerialNumberDigits)
        End Get
    End Property
#End Region


#Region "Methods"

    Public Overrides Function GetEncodingString() As String
        ' Reading FilterValue here can throw when the AFI holds an out-of-range value.
        Return String.Format(My.Resources.MIDALOR96_Encoding_String_Format, _
            FilterValue, SerialNumber)
    End Function


    Public Function GetDisplayString() As String
        Return String.Format(My.Resources.MIDALOR96_Display_String, SerialNumber)

    End Function

    ' IComparable implementations
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        ' Arguments that are not a MelleLioTag become Nothing before being compared.
        Return Compare(Me, TryCast(obj, MelleLioTag))
    End Function

    Public Overloads Function CompareTo( _
    ByVal other As MIDALOR96) As Integer _
    Implements IComparable(Of MIDALOR96).CompareTo
        Return Compare(Me, other)
    End Function

    ' IEquatable implementation
    Public Overloads Function Equals( _
    ByVal other As MIDALOR96) As Boolean _
    Implements IEquatable(Of MIDALOR96).Equals
        ' Equality is defined as a comparison result of 0, so it follows EPCMemory.Compare.
        Return Compare(Me, other) = 0
    End Function

#End Region

#Region "Utility Methods"
    ''' <summary>
    ''' Compares two EPCMemory objects
    ''' </summary>
    ''' <param name="v1">First operand</param>
    ''' <param name="v2">Second operand</param>
    ''' <returns>
    ''' 0 if the values are equal.
    ''' &lt; 0 if <paramref name="v1" /> is less than <paramref name="v2" />
    ''' &gt; 0 if <paramref name="v1" /> is greater than <paramref name="v2" />
    ''' </returns>
    ''' <remarks>
    ''' <para>IMPORTANT: EPCMemory class is a superclass of MelleLioTag.  
    ''' It is possible that an attempt will be made to compare a MIDALOR96
    ''' object to another MelleLioTag object that is *NOT* a MIDALOR96 object.
    ''' In these cases, the comparison returns the value returned
    ''' by the base class version of the function.
    ''' </para>
    ''' </remarks>
    Public Shared Shadows Function Compare( _
    ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer

        ' Ordering and equality are decided entirely by the EPCMemory comparison, even against
        ' tags of other types.
        Return EPCMemory.Compare(v1, v2)

    End Function
#End Region

#Region "Object State Validation Functions"
    Public Shadows Function IsValid() As Boolean
        Dim PrivResult As Boolean = True

        ' Fields are checked in order and checking stops at the first failure; the filter value
        ' and PC are not part of this check.
        PrivResult = IsEPCFieldInRange(My.Resources.Reserved_1, 95, 48, 0UL, 0UL)

        If PrivResult Then _
            PrivResult = IsSerialNumberPrefixValid( _
                GetEPCField(My.Resources.Serial_Number_Prefix, 47, 24, 8))

        If PrivResult Then _
            PrivResult = IsEPCFieldInRange(My.Resources.Serial_Number_Digits, _
                23, 0, MinSerialNumberDigits, MaxSerialNumberDigits)

        Return PrivResult

    End Function


#End Region ' Object State Validation Functions

#Region "Conversion Functions"


    ''' <summary>
    ''' Seven words are the PC word followed by the six EPC words of a 96-bit tag; any other length
    ''' returns Nothing instead of throwing.
    ''' </summary>
    Public Shared Function TryConvertTagDataToMIDALOR96( _
        ByVal Data() As UInt16 _
        ) As MIDALOR96
        If Data Is Nothing Then
            Return Nothing
        ElseIf Data.Length <> 7 Then
            Return Nothing
        Else


            Dim Gen2PC As UInt16 = Data(0)
            Dim EPCData() As UInt16 = GetSubset(Data, 1, 6)

            Return TryConvertTagDataToMIDALOR96(Gen2PC, EPCData)

        End If
    End Function

    Public Shared Function TryConvertTagDataToMIDALOR96( _
        ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16 _
        ) As MIDALOR96

        If EPCData Is Nothing Then
            Return Nothing
        ElseIf EPCData.Length <> 6 Then
            Return Nothing
        Else
            ' Returns Nothing when the data decodes to a valid encoding of some other type.
            Return TryCast( _
                TryConvertTagDataToEPCEncoding( _
                    Gen2PC, EPCData), MIDALOR96)

        End If

    End Function

    Public Shared Function TryConvertTagHexToMIDALOR96( _
        ByVal HexString As String _
        ) As MIDALOR96

        ' Null or empty input returns Nothing without reaching the factory.
        If String.IsNullOrEmpty(HexString) Then
            Return Nothing
        Else
            Return TryCast( _
                TryConvertTagHexToEPCEncoding(HexString), MIDALOR96)

        End If
    End Function

    Public Shared Function TryConvertRawURItoMIDALOR96( _
        ByVal RawURI As String _
        ) As MIDALOR96

        If String.IsNullOrEmpty(RawURI) Then
            Return Nothing
        Else
            Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), MIDALOR96)

        End If

    End Function

    Public Shared Function TryConvertTagHexToEPCEncoding( _
        ByVal TagHex As String _
        ) As EPCEncoding

        Try
            Dim Result As EPCEncoding = Nothing
            ' Result stays Nothing when parsing fails; the Boolean result is not needed because
            ' Nothing already means failure.
            EPCEncodingFactory.TryParseHex(TagHex, Result)
            Return Result

        Catch ex As Exception
            Return Nothing

        End Try

    End Function

    Public Shared Function TryConvertTagDataToEPCEncoding( _
        ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16 _
        ) As EPCEncoding

        Try
            ' The PC word is set apart by the separator, while the EPC words are joined with no
            ' separator.
            Dim TagHex As String = _
                Gen2PC.ToString(My.Resources.Hex_Word_Format) & _
                My.Resources.Hex_Word_Separator & _
                AsString(EPCData, My.Resources.Hex_Word_Format, "")
            Dim Result As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, Result)
            Return Result

        Catch
            Return Nothing

        End Try

    End Function

    Public Shared Function TryConvertRawURIToEPCEncoding( _
        ByVal RawURI As String _
        ) As EPCEncoding

        Try
            Dim Result As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseRawUri(RawURI, Result)
            Return Result

        Catch ex As Exception
            Return Nothing

        End Try

    End Function


#End Region

#Region "URI Parsing Functions"
    ''' <summary>
    ''' Parses a URI to determine if it is a MIDALOR96 pure
    ''' identity code
    ''' </summary>
    ''' <param name="Uri">A pure identity EPC URI</param>
    ''' <returns>
    ''' Returns a MIDALOR96 object if the parsing
    ''' succeeded.
    ''' </returns>
    ''' <exception cref="System.ArgumentOutOfRangeException">
    ''' Thrown if any identifiers are out of their legal range
    ''' </exception>
    ''' <exception cref="System.FormatException">
    ''' Thrown if the Uri is not a MIDALOR96 pure identity URI or
    ''' if the filter value, serial number prefix, or
    ''' the serial number is invalid.
    ''' </exception>
    Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As MIDALOR96


        ' The short form "midalor-96:..." is given the full prefix so that both forms go through the
        ' one full-URI check below.
        If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then

            Uri = UriRegexPatternPrefixBase & Uri

        End If

        ' The scheme part matches in any case; the body after the tag type is case-sensitive.
        If Regex.Match(Uri, UriRegexPatternTag).Success() Then

            ' For "urn:mellelio:tag:midalor-96:body" the body follows the prefix. The serial number
            ' prefix may itself hold periods and colons, so the fields are taken by position: one
            ' digit, a period, the prefix, a period and six digits.
            Dim Body As String = Uri.Substring(UriRegexPatternPrefix.Length)
            Dim BodyArray() As String = {Body.Substring(0, 1), Body.Substring(2, Body.Length - 9), Body.Substring(Body.Length - 6)}

            ' The regex has already limited this to one digit from 0 to 3.
            Dim FilterValue As FilterValues = CByte(BodyArray(0))
            Dim SNPrefix As String = BodyArray(1)
            ' The regex guarantees six digits with at least one non-zero; leading zeros are
            ' allowed, e.g. "000042" becomes 42.
            Dim SerialNumber As UInteger = BodyArray(2)

            Try
                Return New MIDALOR96(FilterValue, SNPrefix, SerialNumber)

            Catch ex As Exception

                Throw ex

            End Try

        Else

            ' URI was not in proper format.
            Throw New EPCUriInvalidException(EncodingScheme, Uri)

        End If


    End Function

    ''' <summary>
    ''' Attempts to parse a string containing the entire EPC URI for a MIDALOR96
    ''' </summary>
    ''' <param name="Str">The string to parse</param>
    ''' <param name="Tag">
    ''' The EPC object represented by the string.  
    ''' Nothing if the string is not a valid MIDALOR96 URI.
    ''' </param>
    ''' <returns>
    ''' True if the string could be parsed to a MIDALOR96 object, False otherwise.
    ''' </returns>
    Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As MIDALOR96) As Boolean
        Try
            ' Any exception, including a null string, turns into False with Tag set to Nothing.
            Tag = ParseTagEncodingURI(Str)
            Return True
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function
#End Region

#Region "Filter Value To AFI Conversion"

    Public Shared Function FilterValueToAFI(ByVal FilterValue As FilterValues) As Byte
        ' The filter value fills the low three bits and bit 3 is always set: SingleItem 0 gives
        ' AFI 8, Pallet 2 gives 10, _Reserved_7 gives 15.
        Return 8 Or CType(FilterValue, Byte)
    End Function

    Public Shared Function AFIToFilterValue( _
    ByVal AFI As Byte) As FilterValues
        ' Only bit 3 is cleared, so any higher AFI bits survive: AFI 10 gives 2 (Pallet), but AFI
        ' 26 (&H1A) gives 18, which ValidateFilterValue later rejects.
        Return CType(AFI And Not CType(8, Byte), FilterValues)
    End Function

    Public Shared Function FilterValueToGen2PC( _
    ByVal FilterValue As FilterValues) As UInt16
        ' Because the word count and toggle are always set here, any PC built by this function
        ' passes the first two checks of IsValidGen2PC.
        Return EncodeProtocolControl( _
            WordsForNumBits(NumBits), _
            True, _
            FilterValueToAFI(FilterValue))

    End Function

    Public Shared Function Gen2PCToFilterValue( _
    ByVal Gen2PC As UInt16) As FilterValues
        Return AFIToFilterValue(GetAFIFromPC(Gen2PC))

    End Function

#End Region

#Region "Gen2 PC Validation Function"
    Public Shared Function IsValidGen2PC( _
    ByVal Gen2PC As UInt16) As Boolean

        ' A PC must declare exactly the word count for 96 bits and have the toggle bit set before
        ' its AFI is looked at.
        If GetNumWordsFromPC(Gen2PC) <> WordsForNumBits(NumBits) Then
            Return False
        ElseIf Not GetNSIToggleBitFromPC(Gen2PC) Then
            Return False
        Else

            Dim AFI As Byte = GetAFIFromPC(Gen2PC)

            Try
                ' Only AFI 8 to 10 (bit 3 set, filter values 0 to 2) are valid, the same that the
                ' constructor takes; the conversion itself throws for none.
                If AFI < 8 OrElse AFIToFilterValue(AFI) > FilterValues.Pallet Then Return False
            Catch
                Return False
            End Try

            Return True

        End If

    End Function
#End Region

#Region "Overrideable Properties"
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

#Region "Field Validation Functions"

    Protected Shared Sub ValidateFilterValue( _
    ByVal FilterValue As FilterValues)

        ' FilterValues is a Byte, so only the upper limit of 7 can actually fail; reserved values
        ' 3 to 7 pass.
        If CByte(FilterValue) < MinFilterValue Or _
        MaxFilterValue < CByte(FilterValue) Then
            Throw New EPCFieldOutOfRangeException( _
                EncodingScheme, My.Resources.Filter_Value, _
                FilterValue, MinFilterValue, MaxFilterValue)
        End If
    End Sub

    Protected Shared Function IsSerialNumberPrefixValid(ByVal EncodedSerialNumberPrefix() As Byte) As Boolean
        Dim PrivResult As Boolean = False

        Try
            DecodeSerialNumberPrefix(EncodedSerialNumberPrefix)
            PrivResult = True

        Catch ex As Exception
            PrivResult = False

        End Try

        Return PrivResult
    End Function


#End Region

#Region "Field Conversion Functions"

    Protected Shared Function EncodeSerialNumberPrefix(ByVal SNPrefix As String) As Byte()
        ' The length is checked before the pattern, so a prefix that is too long reports out of
        ' range rather than invalid.
        If SNPrefix.Length > MaxSerialPrefixLength Then
            Throw New EPCFieldOutOfRangeException( _
                EncodingScheme, My.Resources.Serial_Number_Prefix, _
                SNPrefix, 0, MaxSerialPrefixLength)

        ElseIf Not Regex.IsMatch(SNPrefix, "^" & SerialNumberPrefixPattern & "$") Then
            Throw New EPCFieldInvalidException( _
                EncodingScheme, My.Resources.Serial_Number_Prefix, _
                SNPrefix)

        Else
            ' For characters &H20 to &H7E UTF-8 gives one byte per character, so three characters
            ' fill the 24-bit field.
            Return System.Text.Encoding.UTF8.GetBytes(SNPrefix)

        End If
    End Function

    Protected Shared Function DecodeSerialNumberPrefix(ByVal EncodedSNPrefix() As Byte) As String
        Dim PrivResult As String = String.Empty

        ' The field holds 24 bits of 8-bit characters, so more than three bytes cannot come from a
        ' well-formed tag.
        If EncodedSNPrefix.Length > MaxSerialPrefixLength Then
            Throw New EPCFieldOutOfRangeException( _
                EncodingScheme, My.Resources.Serial_Number_Prefix, _
                EncodedSNPrefix, 0, MaxSerialPrefixLength)
        End If

        Try

            ' Bytes outside &H20 to &H7F are dropped instead of rejected, so {&H41, 0, 0} decodes
            ' to "A"; this is how a prefix shorter than three characters comes back out of the
            ' 24-bit field.
            For Each ByteVal As Byte In EncodedSNPrefix
                ' Civilians have no business with those control values...
                If ByteVal >= MinSerialPrefixChar AndAlso ByteVal <= MaxSerialPrefixChar Then _
                    PrivResult &= ChrW(ByteVal)

            Next

        Catch ex As Exception
            Throw New EPCFieldInvalidException( _
                EncodingScheme, My.Resources.Serial_Number_Prefix, _
                EncodedSNPrefix, My.Resources.SNPref_Dec_Unknown)

        End Try

        ' If every byte was dropped the result is empty, and the pattern needs at least one
        ' character, so an all-control field fails here.
        If Not Regex.IsMatch(PrivResult, SerialNumberPrefixPattern) Then
            Throw New EPCFieldInvalidException( _
                EncodingScheme, My.Resources.Serial_Number_Prefix, _
                EncodedSNPrefix, My.Resources.SNPref_Dec_Invalid)

        End If

        Return PrivResult

    End Function


#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a tag from its URI fields, e.g. 0, "ABC" and 42 for urn:mellelio:tag:midalor-96:0.ABC.000042
    ''' </summary>
    Public Sub New(ByVal FilterValue As FilterValues, ByVal SNPrefix As String, ByVal SerialNumber As UInteger)
        MyBase.New(NumBits, FilterValueToAFI(FilterValue))
        Me.SerialNumberPrefix = SNPrefix
        Me.SerialNumberDigits = SerialNumber
    End Sub

    Protected Friend Sub New( _
    ByVal Gen2PC As UInt16, _
    ByVal EPCData() As UInt16)

        Dim TagAFI As Byte = GetAFIFromPC(Gen2PC)

        Select Case TagAFI
            ' Only AFI 8 to 10 are accepted, i.e. filter values 0 to 2; a PC carrying a reserved
            ' filter value 3 to 7 (AFI 11 to 15) makes this constructor throw ArgumentException.
            Case 8 To 10
                InitMelleLioTag(NumBits, Gen2PC, EPCData)

            Case Else
                Throw New ArgumentException( _
                    String.Format( _
                        My.Resources.tst_CtrProtCtrWd_Bad_Tag_Type, _
                            Gen2PC, TagAFI), _
                    My.Resources.ArgNm_Gen2PC)

        End Select
    End Sub

#End Region

End Class

End Namespace
