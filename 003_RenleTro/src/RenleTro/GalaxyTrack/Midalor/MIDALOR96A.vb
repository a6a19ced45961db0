' Models a 96-bit tag whose memory holds four packed fields: two reserved bits, a
' significant-digit count, a six-character serial prefix and a 48-bit serial number. It converts
' between that memory, hex strings and URIs of the form urn:mellelio:tag:midalor-96a:F.DPREFIX.N.
' Raw tag data goes through EPCEncodingFactory to a registered sub-factory, whose Create calls the
' Protected Friend constructor and then discards results that fail IsValid. URIs go through
' ParseTagEncodingURI to the public constructor, whose property setters write each field. The
' factories are singletons registered with NonEPCTagFactory, and every type checks its license in
' its shared constructor before any other use.
Imports System.Text
Imports System.Text.RegularExpressions
Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal.TDS
Imports System.ComponentModel
Imports Licensing

Namespace RenleTro.GalaxyTrack.Midalor
<CLSCompliant(False)> _
<LicenseProvider(GetType(ActivationLicenseProvider))> _
Partial Public Class MIDALOR96A
  Inherits MelleLio.MelleLioTag
  Implements IComparable(Of MIDALOR96A)
  Implements IEquatable(Of MIDALOR96A)

  'Define the general TDS stuff that doesn't change from one version to another:

#Region "public constants"

  ''' <summary>
  ''' Six 16-bit words of memory; Functions.WordsForNumBits turns this into the length placed in the
  ''' protocol-control word.
  ''' </summary>
  Public Const NumBits As Integer = 96

  Public Const EncodingScheme As String = "MIDALOR-96A"

  Public Const UriTagType As String = "midalor-96a"

  Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:midalor-96a:"
  ''' <summary>
  ''' The URI accepts filters 0 to 3 only, although FilterValues and Min/MaxFilterValue span 0 to 7.
  ''' </summary>
  Private Const FilterValuePattern As String = "[0-3]"
  ''' <summary>
  ''' The longer alternative is tried first, so in 15AB.42 the text 15 is over 14, the digit count
  ''' becomes 1 and the prefix becomes 5AB.
  ''' </summary>
  Private Const SignificantDigitsPattern As String = "(1[0-4]|[1-9])"
  ''' <summary>
  ''' Zero occurrences are allowed, so an empty prefix is valid, as in 0.5.42.
  ''' </summary>
  Private Const VisibleASCII As String = "[\x20-\x7E]{0,6}"
  Private Const SerialNumberDigitsPattern As String = "[0-9]{1,14}"
  ''' <summary>
  ''' Its groups are the filter, the significant digits, the serial-number prefix and the number.
  ''' </summary>
  Public Const UriRegexPatternTagBody As String = "(" & FilterValuePattern & ")\." & _
                                                  SignificantDigitsPattern & "(" & VisibleASCII & ")\." & _
                                                  "(" & SerialNumberDigitsPattern & ")"
  ''' <summary>
  ''' The prefix is matched case-insensitively and the body case-sensitively. For example,
  ''' "URN:MELLELIO:TAG:MIDALOR-96A:2.5AB.42" matches.
  ''' </summary>
  Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & _
                                              UriRegexPatternTagBody & _
                                              "$"
  ''' <summary>
  ''' Has the same body as UriRegexPatternTag but matches the form that lacks the urn:mellelio:tag:
  ''' part, such as midalor-96a:0.5AB.42.
  ''' </summary>
  Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" & _
                                              UriRegexPatternTagBody & _
                                              "$"

  ''' <summary>
  ''' Holds three bits of filter; bit 3 of the AFI (value 8) marks this tag type, see
  ''' FilterValueToAFI.
  ''' </summary>
  Public Enum FilterValues As Byte
    SingleItem = 0
    Grouping = 1
    Pallet = 2
    _Reserved_3 = 3
    _Reserved_4 = 4
    _Reserved_5 = 5
    _Reserved_6 = 6
    _Reserved_7 = 7
  End Enum

  Public Const MinFilterValue As Byte = 0
  Public Const MaxFilterValue As Byte = 7

  Public Const MinSignificantDigits As Byte = 1
  Public Const MaxSignificantDigits As Byte = 14

  ''' <summary>
  ''' MaxSerialPrefixChar allows 0x7F while VisibleASCII stops at 0x7E, so a decoded 0x7F survives
  ''' the byte filter but then fails the pattern check.
  ''' </summary>
  Public Const MinSerialPrefixChar As Byte = &H20
  Public Const MaxSerialPrefixChar As Byte = &H7F
  Public Const MaxSerialPrefixLength As Byte = 6

  Public Const MinSerialNumberDigits As ULong = 1
  ''' <summary>
  ''' Fourteen nines (99,999,999,999,999) fit in the 48 bits 47..0, whose limit is 2^48 =
  ''' 281,474,976,710,656.
  ''' </summary>
  Public Const MaxSerialNumberDigits As ULong = 99999999999999

#End Region

#Region "public properties"

  ''' <summary>
  ''' Filter is not stored as an EPC field; it lives in the AFI of the protocol-control word.
  ''' </summary>
  Public Property FilterValue() As FilterValues
    Get
      ' Assigns the VB function-name return variable, then checks it before returning.
      FilterValue = AFIToFilterValue(AFI)
      ValidateFilterValue(FilterValue)
    End Get
    Set(ByVal value As FilterValues)
      ValidateFilterValue(value)
      ' Rebuilds the whole protocol-control word (length, toggle bit and AFI) from the filter
      ' alone.
      mProtocolControl = FilterValueToGen2PC(value)
    End Set
  End Property


  ''' <summary>
  ''' Two bits, 95 and 94, with both bounds 0, so only zero is in range.
  ''' </summary>
  Public Property Reserved_1() As Byte
    Get
      Return GetEPCField("Reserved_1", 95, 94, 0, 0)
    End Get
    Set(ByVal value As Byte)
      SetEPCField("Reserved_1", 95, 94, 0, 0, value)
    End Set
  End Property

  ''' <summary>
  ''' Four bits, 93..90, that set the zero-padded width of the number in SerialNumber and
  ''' SerialNumberUnformatted.
  ''' </summary>
  Public Property SignificantDigits() As Byte
    Get
      Return GetEPCField("SignificantDigits", 93, 90, MinSignificantDigits,
                         MaxSignificantDigits)
    End Get
    Set(ByVal value As Byte)
      SetEPCField("SignificantDigits", 93, 90, MinSignificantDigits,
                  MaxSignificantDigits, value)
    End Set
  End Property

  ''' <summary>
  ''' The 42 bits from 89 to 48 give room for six 7-bit characters, which matches
  ''' MaxSerialPrefixLength. The delegates convert between those bytes and the string.
  ''' </summary>
  Public Property SerialNumberPrefix() As String
    Get
      Return GetEPCField("SerialNumberPrefix", 89, 48, 7, AddressOf DecodeSerialNumberPrefix)
    End Get
    Set(ByVal value As String)
      SetEPCField("SerialNumberPrefix", 89, 48, 7, AddressOf EncodeSerialNumberPrefix, value)
    End Set
  End Property

  ''' <summary>
  ''' Bits 47..0 hold the plain binary value of the number portion.
  ''' </summary>
  Public Property SerialNumberDigits() As ULong
    Get
      Return GetEPCField("SerialNumberDigits", 47, 0, MinSerialNumberDigits,
                         MaxSerialNumberDigits)
    End Get
    Set(ByVal value As ULong)
      SetEPCField("SerialNumberDigits", 47, 0, MinSerialNumberDigits,
                  MaxSerialNumberDigits, value)
    End Set
  End Property

  ''' <summary>
  ''' Reads the prefix and number bits together (89..0) as a single span and returns it as a string.
  ''' </summary>
  Public ReadOnly Property UniqueId() As String
    Get
      Return GetEPCField("SerialNumberPrefix,SerialNumberDigits", 89, 0, 8).AsString()
    End Get
  End Property

  Public ReadOnly Property SerialNumber() As String
    Get
      ' The digit count becomes a format width. With prefix AB, number 42 and 5 significant
      ' digits, "{1:d5}" gives AB.00042.
      Return String.Format("{0}.{1:d" & SignificantDigits & "}", SerialNumberPrefix,
                           SerialNumberDigits)
    End Get
  End Property


  Public ReadOnly Property SerialNumberUnformatted() As String
    Get
      ' Same as SerialNumber without the period between prefix and number, e.g. AB00042.
      Return String.Format("{0}{1:d" & SignificantDigits & "}", SerialNumberPrefix,
                           SerialNumberDigits)
    End Get
  End Property

#End Region

#Region "public methods"

  Public Overrides Function GetEncodingString() As String
    ' Filter, significant digits with the prefix, then the number, e.g. 0.5AB.00042.
    Return String.Format("{0:d}.{1}{2}", FilterValue, SignificantDigits, SerialNumber)
  End Function

  Public Function GetDisplayString() As String
    Return String.Format("Midalor # {0}", SerialNumber)
  End Function

#End Region

#Region "public overrides"

#Region "IComparable support"
  ''' <summary>
  ''' Any object that is not a MelleLioTag arrives at Compare as Nothing.
  ''' </summary>
  Public Function CompareTo(ByVal obj As Object) As Integer
    Return Compare(Me, TryCast(obj, MelleLio.MelleLioTag))
  End Function
  Public Function CompareTo(ByVal other As MIDALOR96A) As Integer _
    Implements System.IComparable(Of MIDALOR96A).CompareTo
    Return Compare(Me, other)
  End Function
#End Region

  ''' <summary>
  ''' Equality is whatever EPCMemory.Compare reports as 0, not reference identity.
  ''' </summary>
  Public Overloads Function Equals(ByVal other As MIDALOR96A) As Boolean _
  Implements System.IEquatable(Of MIDALOR96A).Equals
    Return (Compare(Me, other) = 0)
  End Function

#End Region

#Region "public shared methods"

  ''' <summary>
  ''' Shadows the inherited Compare by name and hands the order to EPCMemory.Compare.
  ''' </summary>
  Public Shared Shadows Function Compare(ByVal v1 As MelleLio.MelleLioTag, ByVal v2 As MelleLio.MelleLioTag) As Integer
    Return EPCMemory.Compare(v1, v2)
  End Function

  ''' <summary>
  ''' Shadows hides the base IsValid by name. A call through a MelleLioTag reference runs the base
  ''' version, not these field checks.
  ''' </summary>
  Public Shadows Function IsValid() As Boolean
    ' Reads each field raw instead of through the properties. The prefix is fetched as bytes and
    ' checked by attempting a decode, so no exception escapes for bad data.
    If Not IsEPCFieldInRange("Reserved_1", 95, 94, 0, 0) OrElse
       Not IsEPCFieldInRange("SignificantDigits", 93, 90, MinSignificantDigits, MaxSignificantDigits) OrElse
       Not IsSerialNumberPrefixValid(GetEPCField("SerialNumberPrefix", 89, 48, 7)) OrElse
       Not IsEPCFieldInRange("SerialNumberDigits", 47, 0, MinSerialNumberDigits, MaxSerialNumberDigits) Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Data is the protocol-control word followed by the six EPC words: 7 words in all.
  ''' </summary>
  Public Shared Function TryConvertTagDataToMIDALOR96a(ByVal Data() As UShort) As MIDALOR96A
    If (Data Is Nothing) Then Return Nothing
    If Data.Length <> 7 Then Return Nothing
    Dim Gen2PC As UShort = Data(0)
    ' Takes words 1 to 6 and leaves out the PC in word 0.
    Dim EPCData() As UShort = Data.GetSubset(1, 6)
    Return TryConvertTagDataToMIDALOR96a(Gen2PC, EPCData)
  End Function

  Public Shared Function TryConvertTagDataToMIDALOR96a(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As MIDALOR96A
    If (EPCData Is Nothing) Then Return Nothing
    If EPCData.Length <> 6 Then Return Nothing
    ' Yields Nothing both when conversion fails and when the factory produced some other tag type.
    Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), MIDALOR96A)
  End Function

  Public Shared Function TryConvertTagHexToMIDALOR96a(ByVal HexString As String) As MIDALOR96A
    If String.IsNullOrEmpty(HexString) Then Return Nothing
    Return TryCast(TryConvertTagHexToEPCEncoding(HexString), MIDALOR96A)
  End Function

  Public Shared Function TryConvertRawURItoMIDALOR96a(ByVal RawURI As String) As MIDALOR96A
    If String.IsNullOrEmpty(RawURI) Then Return Nothing
    Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), MIDALOR96A)
  End Function

  ''' <summary>
  ''' Any exception from the factory is swallowed and reported as Nothing.
  ''' </summary>
  Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
    Try
      Dim Encoding As EPCEncoding = Nothing
      EPCEncodingFactory.TryParseHex(TagHex, Encoding)
      Return Encoding
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As EPCEncoding
    Try
      ' Builds text such as 3000,xxxx... from the PC in four hex digits, a comma, then each EPC
      ' word formatted as X4, and feeds it to the same hex parser as
      ' TryConvertTagHexToEPCEncoding.
      Dim Hex As String = Gen2PC.ToString("X4") & "," & EPCData.AsString("X4")
      Dim Encoding As EPCEncoding = Nothing
      EPCEncodingFactory.TryParseHex(Hex, Encoding)
      Return Encoding
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
    Try
      Dim Encoding As EPCEncoding = Nothing
      EPCEncodingFactory.TryParseRawUri(RawURI, Encoding)
      Return Encoding
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As MIDALOR96A
    'If the value is just a suffix of "midalor-96a:...." 
    '   then prepend the omitted "urn:mellelio:tag:" prefix
    If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then _
      Uri = UriMelleLioTagTypePrefix & Uri

    ' The short form has already been expanded, so only the full pattern needs to match. Failure
    ' throws instead of returning Nothing.
    Dim Match As Match = Regex.Match(Uri, UriRegexPatternTag)
    If Not Match.Success Then
      Throw New EPCUriInvalidException(EncodingScheme, Uri)
    End If

    ' The body has three fields, e.g. 0.5AB.42, and the prefix may itself hold periods and
    ' colons, so the pattern's groups give the filter, significant digits, prefix and number.
    Dim Fields() As String = {Match.Groups(1).Value, Match.Groups(2).Value, _
                              Match.Groups(3).Value, Match.Groups(4).Value}
    ' Groups 1 to 4 were checked by the pattern, so these conversions cannot overflow: the filter
    ' is 0 to 3, the digit count 1 to 14, and the number at most 14 digits.
    Dim aFilter As FilterValues = CType(CType(Fields(0), Byte), FilterValues)
    Dim aSignificantDigits As Byte = CType(Fields(1), Byte)
    Dim aSerialNumberPrefix As String = Fields(2)
    Dim aNumberPortion As ULong = CType(Fields(3), ULong)
    Dim TagEncoding As MIDALOR96A
    Try
      ' The constructor's setters run the field range checks, e.g. a prefix longer than six
      ' characters throws here.
      TagEncoding = New MIDALOR96A(aFilter, aSignificantDigits, aSerialNumberPrefix, aNumberPortion)
    Catch ex As Exception
      Throw ex
    End Try

    Return TagEncoding
  End Function

  ''' <summary>
  ''' Any failure in ParseTagEncodingURI, whether a pattern mismatch or a field out of range,
  ''' becomes False with Tag set to Nothing.
  ''' </summary>
  Public Shared Function TryParseTagEncodingURI(ByVal Str As String, _
                                                ByRef Tag As MIDALOR96A) As Boolean
    Try
      Tag = ParseTagEncodingURI(Str)
      Return True
    Catch
      Tag = Nothing
      Return False
    End Try
  End Function

  Public Shared Function FilterValueToAFI(ByVal FilterValue As FilterValues) As Byte
    ' Sets bit 3 on top of the filter: Pallet (2) gives &H0A = 10.
    Return CByte(&H8 Or FilterValue)
  End Function

  Public Shared Function AFIToFilterValue(ByVal AFI As Byte) As FilterValues
    ' Clears bit 3 only: AFI 9 And &HF7 gives 1, Grouping. Higher bits pass through unchanged.
    Return CType(AFI And &HF7, FilterValues)
  End Function

  Public Shared Function FilterValueToGen2PC(ByVal FilterValue As FilterValues) As UShort
    ' The PC carries the length in words, the toggle bit set to True, and the AFI for the filter.
    Return Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), _
                                           True, FilterValueToAFI(FilterValue))
  End Function

  Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UShort) As FilterValues
    Return AFIToFilterValue(Functions.GetAFIFromPC(Gen2PC))
  End Function

  Public Shared Function IsValidGen2PC(ByVal Gen2PC As UShort) As Boolean
    ' The PC must announce exactly six words, the length of a 96-bit tag.
    If Functions.GetNumWordsFromPC(Gen2PC) <> Functions.WordsForNumBits(NumBits) Then Return False
    ' The toggle bit must be set, as FilterValueToGen2PC always encodes it.
    If Not Functions.GetNSIToggleBitFromPC(Gen2PC) Then Return False
    Dim AFI As Byte = Functions.GetAFIFromPC(Gen2PC)
    Try
      ' Only AFI 8 to 10 (bit 3 set, filters 0 to 2) are valid, as in the constructor; the
      ' conversion itself throws for none.
      If AFI < 8 OrElse AFIToFilterValue(AFI) > FilterValues.Pallet Then Return False
    Catch ex As Exception
      Return False
    End Try
    Return True
  End Function

  Public Shared Function IsSerialPrefixValid(ByVal Prefix As String) As Boolean
    ' Allows an empty string and up to six characters from space to tilde.
    Return Regex.IsMatch(Prefix, "^" & VisibleASCII & "$")
  End Function

  Public Shared Function IsSerialDigitsValid(ByVal SNDigits As String) As Boolean
    Return Regex.IsMatch(SNDigits, "^" & SerialNumberDigitsPattern & "$")
  End Function

  Public Shared Function IsValidSerialNumber(ByVal SerialNumber As String) As Boolean
    ' The pattern is not anchored and needs the full filter.digits-prefix.number body, e.g.
    ' 0.5AB.42, not just AB.00042.
    Return Regex.IsMatch(SerialNumber, UriRegexPatternTagBody)
  End Function

#End Region

#Region "protected overrides"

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

#Region "protected shared methods"

  Protected Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)
    ' A Byte-based enum is never below 0, so in practice only values above 7 throw.
    If (FilterValue < MinFilterValue) Or (FilterValue > MaxFilterValue) Then
      Throw New EPCFieldOutOfRangeException(EncodingScheme, "Filter",
                                            FilterValue, MinFilterValue,
                                            MaxFilterValue)
    End If
  End Sub


  ''' <summary>
  ''' Validity means the decoder accepts the bytes; the decoded text is thrown away.
  ''' </summary>
  Protected Shared Function IsSerialNumberPrefixValid(ByVal EncodedSerialNumberPrefix() As Byte) As Boolean
    Dim IsValid As Boolean = False
    Try
      DecodeSerialNumberPrefix(EncodedSerialNumberPrefix)
      IsValid = True
    Catch ex As Exception
      IsValid = False
    End Try
    Return IsValid
  End Function

  Protected Shared Function EncodeSerialNumberPrefix(ByVal SNPrefix As String) As Byte()
    ' Length is checked before content, so a seven-character prefix reports out of range rather
    ' than invalid.
    If SNPrefix.Length > MaxSerialPrefixLength Then
      Throw New EPCFieldOutOfRangeException(EncodingScheme,
                                            "SerialNumberPrefix", SNPrefix, 0,
                                            MaxSerialPrefixLength)
    End If
    If Not Regex.IsMatch(SNPrefix, "^" & VisibleASCII & "$") Then
      Throw New EPCFieldInvalidException(EncodingScheme, _
                                         "SerialNumberPrefix", SNPrefix)
    End If
    ' Once the pattern has passed, every character is ASCII, so UTF-8 yields exactly one byte per
    ' character.
    Return System.Text.Encoding.UTF8.GetBytes(SNPrefix)
  End Function

  Protected Shared Function DecodeSerialNumberPrefix(ByVal EncodedSNPrefix() As Byte) As String
    ' More than six bytes is rejected before any character is looked at.
    If EncodedSNPrefix.Length > MaxSerialPrefixLength Then
      Throw New EPCFieldOutOfRangeException(EncodingScheme,
                                            "SerialNumberPrefix",
                                            EncodedSNPrefix, 0,
                                            MaxSerialPrefixLength)
    End If
    Dim DecodedPrefix As String = ""
    Try
      For Each b As Byte In EncodedSNPrefix
        ' Bytes outside the range are dropped silently: {&H41, &H42, 0, 0, 0, 0} decodes to AB, so
        ' zero padding vanishes.
        If (b >= MinSerialPrefixChar) AndAlso (b <= MaxSerialPrefixChar) Then
          DecodedPrefix &= ChrW(b)
        End If
      Next
    Catch e As Exception
      Throw New EPCFieldInvalidException(EncodingScheme,
                                         "SerialNumberPrefix",
                                         EncodedSNPrefix,
                                         "Could not use the returned bytes " & _
                                         "as Unicode characters.")
    End Try
    ' Whatever survives the byte filter must still be visible ASCII, or the field is reported
    ' invalid.
    If Not Regex.IsMatch(DecodedPrefix, "^" & VisibleASCII & "$") Then
      Throw New EPCFieldInvalidException(EncodingScheme,
                                         "SerialNumberPrefix",
                                         EncodedSNPrefix,
                                         "Result is not valid as a MIDALOR-96A tag's " & _
                                         "serial-number prefix.")
    End If
    Return DecodedPrefix
  End Function

#End Region

#Region "internal constructors"

  ''' <summary>
  ''' Creates a tag from its URI fields, e.g. 0, 5, "AB" and 42 for urn:mellelio:tag:midalor-96a:0.5AB.42
  ''' </summary>
  Public Sub New(ByVal Filter As FilterValues, ByVal SignificantDigits As Byte, _
                 ByVal SerialNumberPrefix As String, ByVal SerialNumberDigits As ULong)
    ' The base receives the size and the AFI. The three setters that follow then write and
    ' range-check each field in turn.
    MyBase.New(NumBits, FilterValueToAFI(Filter))
    Me.SignificantDigits = SignificantDigits
    Me.SerialNumberPrefix = SerialNumberPrefix
    Me.SerialNumberDigits = SerialNumberDigits
  End Sub

  ''' <summary>
  ''' Used by the factory for raw tag memory; no field checks run here, so callers follow up with
  ''' IsValid.
  ''' </summary>
  Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
    Dim AFI As Byte = Functions.GetAFIFromPC(Gen2PC)
    ' AFIs 8, 9 and 10 are filters 0 to 2 with bit 3 set. Anything else, including reserved
    ' filters, throws before memory is loaded.
    Select Case AFI
      Case 8, 9, 10
        InitMelleLioTag(NumBits, Gen2PC, EPCData)
      Case Else
        Throw New ArgumentException(
            String.Format("Gen2PC ({0:X}H) is not valid for this tag type; found AFI: {1:g}", Gen2PC, AFI),
            "Gen2PC")
    End Select
  End Sub

  Shared Sub New()
    ' This runs once before the type is first used. If validation throws, the runtime wraps it in
    ' TypeInitializationException, and every later use of MIDALOR96A fails the same way.
    LicenseManager.Validate(GetType(MIDALOR96A))
  End Sub

#End Region

End Class

<CLSCompliant(False)> _
<LicenseProvider(GetType(ActivationLicenseProvider))> _
Public Class MIDALOR96Factory
  Inherits NonEPCTagSubFactory

  'Singleton implementation: 
#Region "Singleton implementation"
  Protected Shared mInstance As MIDALOR96Factory
  ''' <summary>
  ''' Validates the license before building the single instance, so Instance and Register never see
  ''' an unlicensed object.
  ''' </summary>
  Shared Sub New()
    LicenseManager.Validate(GetType(MIDALOR96Factory))
    mInstance = New MIDALOR96Factory
  End Sub
  Public Shared ReadOnly Property Instance() As MIDALOR96Factory
    Get
      Return mInstance
    End Get
  End Property
#End Region

#Region "public singleton methods"

  'Register this sub-factory with the EPC-Tag Factory:
  Public Shared Sub Register()
    ' Hands the singleton to the shared factory, which can then route tags and URIs to Create and
    ' ParseTagEncodingUri.
    NonEPCTagFactory.Register(mInstance)
  End Sub

#End Region

#Region "public overrides"

  ''' <summary>
  ''' Accepts the same three AFIs as the MIDALOR96A constructor: filters 0 to 2 with bit 3 set.
  ''' </summary>
  Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
    Select Case AFI
      Case 8, 9, 10 : Return True
      Case Else : Return False
    End Select
  End Function

  Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
    ' Accepts the full URI form or the short form, against the MIDALOR96 patterns.
    Return Regex.IsMatch(Uri, MIDALOR96.UriRegexPatternTag) OrElse _
           Regex.IsMatch(Uri, MIDALOR96.UriRegexPatternTagShort)
  End Function

  Public Overrides Function Create( _
    ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
    ' Create is overridable, so in MIDALOR96AFactory this two-argument call reaches the MIDALOR96A
    ' override. The -1 is never read by either override.
    Return Create(-1, Gen2PC, EPCData)
  End Function

  Public Overrides Function Create( _
    ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
    Dim CreatedTag As MIDALOR96 = New MIDALOR96(Gen2PC, EPCData)
    ' Field errors give Nothing, but an invalid AFI makes the constructor throw instead.
    If Not CreatedTag.IsValid Then
      CreatedTag = Nothing
    End If
    Return CreatedTag
  End Function

  Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
    Return MIDALOR96.ParseTagEncodingURI(Uri)
  End Function

#End Region

#Region "protected methods"

  Protected Sub New()
  End Sub

#End Region

End Class

''' <summary>
''' The sub-factory of MIDALOR96A tags; the AFIs they take are the same as MIDALOR96's.
''' </summary>
<CLSCompliant(False)> _
<LicenseProvider(GetType(ActivationLicenseProvider))> _
Public Class MIDALOR96AFactory
  Inherits MIDALOR96Factory

  ''' <summary>
  ''' Shadows gives this class its own singleton field, so the base Instance still returns a
  ''' MIDALOR96Factory.
  ''' </summary>
  Protected Shared Shadows mInstance As MIDALOR96AFactory
  Shared Sub New()
    LicenseManager.Validate(GetType(MIDALOR96AFactory))
    mInstance = New MIDALOR96AFactory
  End Sub
  Public Shared Shadows ReadOnly Property Instance() As MIDALOR96AFactory
    Get
      Return mInstance
    End Get
  End Property

  ''' <summary>
  ''' Shadows the base Register; calling it through MIDALOR96AFactory registers this instance, not
  ''' the base one.
  ''' </summary>
  Public Shared Shadows Sub Register()
    NonEPCTagFactory.Register(mInstance)
  End Sub

  ''' <summary>
  ''' Overrides the base check so that MIDALOR96A URIs are recognised, in full or short form.
  ''' </summary>
  Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
    Return Regex.IsMatch(Uri, MIDALOR96A.UriRegexPatternTag) OrElse _
           Regex.IsMatch(Uri, MIDALOR96A.UriRegexPatternTagShort)
  End Function

  Public Overrides Function Create( _
    ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
    ' Throws ArgumentException for an AFI other than 8, 9 or 10 rather than returning Nothing.
    Dim CreatedTag As MIDALOR96A = New MIDALOR96A(Gen2PC, EPCData)
    ' The variable is typed MIDALOR96A, so this runs the shadowing IsValid with its field checks.
    If Not CreatedTag.IsValid Then
      CreatedTag = Nothing
    End If
    Return CreatedTag
  End Function

  Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
    Return MIDALOR96A.ParseTagEncodingURI(Uri)
  End Function

  Protected Sub New()
  End Sub

End Class
End Namespace
