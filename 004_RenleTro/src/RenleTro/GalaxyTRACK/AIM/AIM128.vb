Imports System.Globalization
Imports System.Text.RegularExpressions
Imports RenleTro.GalaxyTRACK.AIM.MelleLio
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility
Imports RenleTro.Utility.DateTimeEx
Imports RenleTro.Utility.StringEx

Namespace RenleTro.GalaxyTRACK.AIM
  ''' <summary>
  ''' Represents the AIM-128 tag scheme.
  ''' </summary>
  <CLSCompliant(False)> _
  Public Class AIM128 : Inherits MelleLioTag
    Implements IComparable(Of AIM128),
               IEquatable(Of AIM128)
#Region "Constants/Enumerations"

    ''' <summary>
    ''' The number of bits in an AIM-128 tag.
    ''' </summary>
    Public Const NumBits As Integer = 128

    ''' <summary>
    ''' The encoding scheme.
    ''' </summary>
    Public Const EncodingScheme As String = "AIM-128"

    ''' <summary>
    ''' The tag type used in the URI representation.
    ''' </summary>
    Public Const UriTagType As String = "aim-128"

    ''' <summary>
    ''' The prefix of the URI representation.
    ''' </summary>
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:" & UriTagType & ":"

    ''' <summary>
    ''' Accepts only 0 to 3, a narrower range than MaxFilterValue.
    ''' </summary>
    Private Const UriRegexPatternFilterValue As String = "[0-3]"
    ''' <summary>
    ''' Same range as MinProcessCode to MaxProcessCode, written without leading zeros.
    ''' </summary>
    Private Const UriRegexPatternProcessCode As String = "([0-9]|[1-5][0-9]|6[0-3])"
    Private Const UriRegexPatternPaintCount As String = "([0-9]|[1-2][0-9]|3[0-1])"
    ''' <summary>
    ''' Printable range 0x20 to 0x7F, 1 to 9 characters, matching MinPartNumberChar,
    ''' MaxPartNumberChar and MaxPartNumberLength.
    ''' </summary>
    Private Const UriRegexPatternPartNumber As String = "[\x20-\x7F]{1,9}"
    ''' <summary>
    ''' Starts at 1, matching MinPlantCode.
    ''' </summary>
    Private Const UriRegexPatternPlantCode As String = "([1-9]|[1-2][0-9]|3[0-1])"
    Private Const UriRegexPatternStationId As String = "([1-9]|[1-2][0-9]|3[0-1])"
    ''' <summary>
    ''' Years 2014 to 2031 match MinMfrDate and MaxMfrDate. Day 31 is accepted for every month, so
    ''' impossible dates are left to the date parse.
    ''' </summary>
    Private Const UriRegexPatternMfrDate As String = "(201[4-9]|202[0-9]|203[0-1])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])"
    ''' <summary>
    ''' Matches 1 to 16383 with no leading zeros. 16383 is the largest 14-bit value.
    ''' </summary>
    Private Const UriRegexPatternSerialNumber As String = "([1-9]|[1-9][0-9]|[1-9][0-9][0-9]|[1-9][0-9][0-9][0-9]|1[0-5][0-9][0-9][0-9]|16[0-2][0-9][0-9]|163[0-7][0-9]|1638[0-3])"

    ''' <summary>
    ''' The tag body of the URI representation.
    ''' </summary>
    Public Const UriRegexPatternTagBody As String = _
      UriRegexPatternFilterValue & _
      "\." & UriRegexPatternProcessCode & _
      "\." & UriRegexPatternPaintCount & _
      "\." & UriRegexPatternPartNumber & _
      "\." & UriRegexPatternPlantCode & _
      "\." & UriRegexPatternStationId & _
      "\." & UriRegexPatternMfrDate & _
      "\." & UriRegexPatternSerialNumber

    ''' <summary>
    ''' The regular expression pattern for validating a URI
    ''' representation.
    ''' </summary>
    Public Const UriRegexPatternTag As String = _
      "^(?i)" & UriRegexPatternPrefix & "(?-i)" & _
      UriRegexPatternTagBody & "$"

    ''' <summary>
    ''' The regex pattern to find a URI-encoding tag inside of a
    ''' string.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = _
      "^(?i)" & UriTagType & ":(?-i)" & _
      UriRegexPatternTagBody & "$"

    ''' <summary>
    ''' Minimum filter value.
    ''' </summary>
    Public Const MinFilterValue As Byte = 0
    ''' <summary>
    ''' Maximum filter value.
    ''' </summary>
    Public Const MaxFilterValue As Byte = 7

    ''' <summary>
    ''' Minimum AIM process code value.
    ''' </summary>
    ''' <remarks>
    ''' The format supports a larger number but for simplicity's
    ''' sake, we will just use the same range as found in the bar
    ''' code and later in the RFID field.
    ''' </remarks>
    Public Const MinProcessCode As Byte = 0
    ''' <summary>
    ''' Maximum AIM process code value.
    ''' </summary>
    ''' <remarks>
    ''' The format supports a larger number but for simplicity's
    ''' sake, we will just use the same range as found in the bar
    ''' code and later in the RFID field.
    ''' </remarks>
    Public Const MaxProcessCode As Byte = 63

    ''' <summary>
    ''' Minimum AIM paint count value.
    ''' </summary>
    ''' <remarks>
    ''' Paint Count is a data field that simply designates the number
    ''' of times a process is performed.
    ''' Range:
    ''' 0=Number not used, 
    ''' 1-30 = Paint count code number, 
    ''' 31=Number greater than 30
    ''' </remarks>
    Public Const MinPaintCount As Byte = 0
    ''' <summary>
    ''' Maximum AIM paint count value.
    ''' </summary>
    ''' <remarks>
    ''' Paint Count is a data field that simply designates the number
    ''' of times a process is performed.
    ''' Range:
    ''' 0=Number not used, 
    ''' 1-30 = Paint count code number, 
    ''' 31=Number greater than 30
    ''' </remarks>
    Public Const MaxPaintCount As Byte = 31

    ''' <summary>
    ''' The minimum ASCII value in the ranges of the included characters sets
    ''' of the AIM standard.
    ''' </summary>
    Public Const MinPartNumberChar As Byte = 32
    ''' <summary>
    ''' The maximum ASCII value in the range of the included characters sets
    ''' of the AIM standard.
    ''' </summary>
    Public Const MaxPartNumberChar As Byte = 127
    ''' <summary>
    ''' The maximum allowed length (in characters) of the part number string.
    ''' </summary>
    Public Const MaxPartNumberLength As Byte = 9

    ''' <summary>
    ''' The minimum plant code which was assigned by the program security 
    ''' administrator.
    ''' </summary>
    ''' <remarks>Not often used.</remarks>
    Public Const MinPlantCode As Byte = 1
    ''' <summary>
    ''' The maximum plant code which was assigned by the program security 
    ''' administrator.
    ''' </summary>
    ''' <remarks>Not often used.</remarks>
    Public Const MaxPlantCode As Byte = 31

    ''' <summary>
    ''' The minimum work station code to which only the 
    ''' program security administrator (or central computer system
    ''' ) can assign numbers.
    ''' </summary>
    Public Const MinStationId As Byte = 1
    ''' <summary>
    ''' The maximum work station code to which only the 
    ''' program security administrator (or central computer system
    ''' ) can assign numbers.
    ''' </summary>
    Public Const MaxStationId As Byte = 31

    ''' <summary>
    '''  The minimum item sequence number.
    ''' </summary>
    Public Const MinSerialNumber As UShort = 1
    ''' <summary>
    '''  The maximum item sequence number.
    ''' </summary>
    Public Const MaxSerialNumber As UShort = 16383


    ''' <summary>
    ''' Formatting string for manufacture date.
    ''' </summary>
    Public Const MfrDateFormat As String = "yyyy-MM-dd"

    ''' <summary>
    ''' The minimum Manufacture Date.
    ''' </summary>
    Public Const MinMfrDate As Date = #1/1/2014#

    ''' <summary>
    ''' The maximum Manufacture Date.
    ''' </summary>
    Public Const MaxMfrDate As Date = #12/31/2031#


    ''' <summary>
    ''' Items used in the Filter value.
    ''' </summary>
    Public Enum FilterValues As Byte
      ''' <summary>
      ''' Tag contains a unique manufactured item.
      ''' </summary>
      SingleItem = 0

      ''' <summary>
      ''' Implicitly 1, following SingleItem.
      ''' </summary>
      Grouping

      ''' <summary>
      ''' Implicitly 2.
      ''' </summary>
      Pallet

      ''' <summary>
      ''' Values 3 to 7 are named so every 3-bit filter value maps to a member.
      ''' </summary>
      _Reserved_3 = 3
      _Reserved_4 = 4
      _Reserved_5 = 5
      _Reserved_6 = 6
      _Reserved_7 = 7
    End Enum

#End Region


#Region "Constructors"

    ''' <summary>
    ''' Create a new instance by copying another instance.
    ''' </summary>
    ''' <param name="AIMTag">The tag to copy.</param>
    Public Sub New(ByVal AIMTag As AIM128)
      Me.New(AIMTag.Gen2PC, AIMTag.EPCData)
    End Sub


    ''' <summary>
    ''' Create a new instance by setting the filter/control bits and
    ''' other properties.
    ''' </summary>
    ''' <param name="FilterValue">The filter value.</param>
    ''' <param name="ProcessCode">The process code.</param>
    ''' <param name="PaintCount">The paint count.</param>
    ''' <param name="PartNumber">The part number.</param>
    ''' <param name="PlantCode">The plant code.</param>
    ''' <param name="StationId">The station id.</param>
    ''' <param name="MfrDate">The manufacturer date.</param>
    ''' <param name="SerialNumber">The serial number.</param>
    Public Sub New(ByVal FilterValue As FilterValues,
                   ByVal ProcessCode As Byte, ByVal PaintCount As Byte,
                   ByVal PartNumber As String, ByVal PlantCode As Byte,
                   ByVal StationId As Byte, ByVal MfrDate As Date,
                   ByVal SerialNumber As UShort)
      ' The base is built with 128 bits and the AFI derived from the filter value.
      MyBase.New(NumBits, FilterValueToAFI(FilterValue))

      ' Each setter enforces its field's range, so any out-of-range argument makes the constructor
      ' throw.
      Me.FilterValue = FilterValue
      Me.ProcessCode = ProcessCode
      Me.PaintCount = PaintCount
      Me.PartNumber = PartNumber
      Me.PlantCode = PlantCode
      Me.StationId = StationId
      Me.MfrDate = MfrDate
      Me.SerialNumber = SerialNumber
    End Sub


    ''' <summary>
    ''' Create a new instance by setting the filter/control bits and
    ''' other properties.  The manufacture date is in a string value.
    ''' </summary>
    ''' <param name="FilterValue">The filter value.</param>
    ''' <param name="ProcessCode">The process code.</param>
    ''' <param name="PaintCount">The paint count.</param>
    ''' <param name="PartNumber">The part number.</param>
    ''' <param name="PlantCode">The plant code.</param>
    ''' <param name="StationId">The station id.</param>
    ''' <param name="MfrDateString">The manufacturer date as a string
    ''' in the format of: <see cref="MfrDateFormat"/></param>
    ''' <param name="SerialNumber">The serial number.</param>
    Public Sub New(ByVal FilterValue As FilterValues,
                   ByVal ProcessCode As Byte, ByVal PaintCount As Byte,
                   ByVal PartNumber As String, ByVal PlantCode As Byte,
                   ByVal StationId As Byte, ByVal MfrDateString As String,
                   ByVal SerialNumber As UShort)
      MyBase.New(NumBits, FilterValueToAFI(FilterValue))

      Try
        Me.FilterValue = FilterValue
        Me.ProcessCode = ProcessCode
        Me.PaintCount = PaintCount
        Me.PartNumber = PartNumber
        Me.PlantCode = PlantCode
        Me.StationId = StationId
        Dim MfrDate As Date = Nothing
        ' Nothing as the provider means the current culture. "-" is a literal in this format, so
        ' the separators must be hyphens.
        If Not Date.TryParseExact(MfrDateString, MfrDateFormat, Nothing, DateTimeStyles.None, MfrDate) Then
          Throw New EPCFieldInvalidException(EncodingScheme, "MfrDate", MfrDateString)
        End If
        Me.MfrDate = MfrDate
        Me.SerialNumber = SerialNumber
      Catch ex As Exception
        Throw ex
      End Try
    End Sub


    ''' <summary>
    ''' Creates a new blank instance.
    ''' </summary>
    ''' <remarks>For serialization use.</remarks>
    Protected Friend Sub New()
      ' A zero PC and an empty word array go through the raw-data constructor and its filter
      ' check.
      Me.New(0, New UShort() {})
    End Sub


    ''' <summary>
    ''' Creates a new instance by setting each byte of the tag
    ''' to the given tag data.
    ''' </summary>
    ''' <param name="Gen2PC">The Gen2 PC value for this tag.</param>
    ''' <param name="EPCData">The EPC bank data for this tag
    ''' with the csi=0 byte in the MSB (first byte).</param>
    ''' <remarks>Used for internal casting operations.</remarks>
    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData As UShort())
      MyBase.New(NumBits, Gen2PC, EPCData)

      ' FilterBits is a Byte, so only values above 7 can fail here.
      Dim FilterBits As Byte = Gen2PCToProtocolControl(Gen2PC)
      If FilterBits < MinFilterValue OrElse MaxFilterValue < FilterBits Then
        Throw New ArgumentException(String.Format("Invalid AFI value: {0} = {1}", Gen2PC, FilterBits), "Gen2PC")
      End If
    End Sub

#End Region


#Region "Properties"

    ''' <summary>
    ''' The Filter Value which indicates the contents of the
    ''' tag.
    ''' </summary>
    ''' <value>Undefined values will result in an <see cref="EPCFieldOutOfRangeException"/>
    ''' exception.</value>
    Public Overloads Property FilterValue() As FilterValues
      Get
        ' Read from the protocol-control value. An undefined value throws instead of being
        ' returned.
        Dim CurrentFilterValue As FilterValues = ProtocolControlToFilter(ProtocolControl)
        ValidateFilterValue(CurrentFilterValue)
        Return CurrentFilterValue
      End Get
      Set(ByVal value As FilterValues)
        ValidateFilterValue(value)
        ' Writes the protocol-control value, not a bit field of the tag data.
        mProtocolControl = FilterToProtocolControl(value)
      End Set
    End Property

    ''' <summary>
    ''' Reserved (8 bits)
    ''' </summary>
    Public Property Reserved_1() As Byte
      Get
        Return CByte(GetBits("Reserved_1", 0, 8, 0, 255))
      End Get
      Set(ByVal value As Byte)
        SetBits("Reserved_1", 0, 8, 0, 255, value)
      End Set
    End Property

    ''' <summary>
    ''' Process Code (6 bits)
    ''' </summary>
    Public Property ProcessCode() As Byte
      Get
        Return CByte(GetBits("ProcessCode", 8, 6, MinProcessCode, MaxProcessCode))
      End Get
      Set(ByVal value As Byte)
        SetBits("ProcessCode", 8, 6, MinProcessCode, MaxProcessCode, value)
      End Set
    End Property

    ''' <summary>
    ''' Paint Count (5 bits)
    ''' </summary>
    Public Property PaintCount() As Byte
      Get
        Return CByte(GetBits("PaintCount", 34, 5, MinPaintCount, MaxPaintCount))
      End Get
      Protected Set(ByVal value As Byte)
        ' The setter is protected, so outside code sets PaintCount only through a constructor.
        SetBits("PaintCount", 34, 5, MinPaintCount, MaxPaintCount, value)
      End Set
    End Property

    ''' <summary>
    ''' Part Number (72 bits)
    ''' </summary>
    Public Property PartNumber() As String
      Get
        Return GetString("PartNumber", 41, 72, MaxPartNumberLength, AddressOf DecodePartNumber)
      End Get
      Set(ByVal value As String)
        SetString("PartNumber", 41, 72, MaxPartNumberLength, AddressOf EncodePartNumber, value)
      End Set
    End Property

    ''' <summary>
    ''' Reserved (9 bits)
    ''' </summary>
    Public Overloads Property Reserved_2() As UShort
      Get
        Return CUShort(GetBits("Reserved_2", 88, 9, 0, 511))
      End Get
      Set(ByVal value As UShort)
        SetBits("Reserved_2", 88, 9, 0, 511, value)
      End Set
    End Property

    ''' <summary>
    ''' Plant Code (5 bits)
    ''' </summary>
    Public Property PlantCode() As Byte
      Get
        Return CByte(GetBits("PlantCode", 97, 5, MinPlantCode, MaxPlantCode))
      End Get
      Set(ByVal value As Byte)
        SetBits("PlantCode", 97, 5, MinPlantCode, MaxPlantCode, value)
      End Set
    End Property

    ''' <summary>
    ''' Work Station ID (5 bits)
    ''' </summary>
    Public Property StationId() As Byte
      Get
        Return CByte(GetBits("StationId", 102, 5, MinStationId, MaxStationId))
      End Get
      Set(ByVal value As Byte)
        SetBits("StationId", 102, 5, MinStationId, MaxStationId, value)
      End Set
    End Property

    ''' <summary>
    ''' Manufacture Date (16 bits)
    ''' </summary>
    Public Property MfrDate() As Date
      Get
        Return GetDate("MfrDate", 107, 16, AddressOf DecodeMfrDate)
      End Get
      Set(ByVal value As Date)
        SetDate("MfrDate", 107, 16, AddressOf EncodeMfrDate, value)
      End Set
    End Property

    ''' <summary>
    ''' The encoded year value.
    ''' </summary>
    Public ReadOnly Property YearValue() As Byte
      Get
        ' The offset from MinMfrDate's year. Example: 2016 gives 2.
        Return CByte(MfrDate.Year - MinMfrDate.Year)
      End Get
    End Property
    ''' <summary>
    ''' The encoded day of the year.
    ''' </summary>
    Public ReadOnly Property DayOfYear() As UShort
      Get
        ' 1 to 366, the value stored in the low 9 bits of the date field.
        Return CUShort(MfrDate.DayOfYear)
      End Get
    End Property

    ''' <summary>
    ''' Item unique serial number (14 bits)
    ''' </summary>
    Public Overloads Property SerialNumber() As UShort
      Get
        Return CUShort(GetBits("SerialNumber", 130, 14, MinSerialNumber, MaxSerialNumber))
      End Get
      Set(ByVal value As UShort)
        SetBits("SerialNumber", 130, 14, MinSerialNumber, MaxSerialNumber, value)
      End Set
    End Property

    ''' <summary>
    ''' The unique ID (20 bits) of the item.
    ''' </summary>
    Public ReadOnly Property UniqueId() As ULong
      Get
        ' Read without any range check, unlike the other fields.
        Return GetBits("UniqueId", 144, 20)
      End Get
    End Property
    ''' <summary>
    ''' The item data.
    ''' </summary>
    Public ReadOnly Property ItemData() As String
      Get
        Return String.Format("{0}.{1}.{2}",
                             ProcessCode, PaintCount, PartNumber)
      End Get
    End Property
    ''' <summary>
    ''' The unique data.
    ''' </summary>
    Public ReadOnly Property UniqueData() As String
      Get
        ' MfrDate is formatted with Date's default current-culture format here, not MfrDateFormat.
        Return String.Format("{0}.{1}.{2}.{3}", PlantCode, StationId, MfrDate, SerialNumber)
      End Get
    End Property

    Public Overrides Function GetEncodingString() As String
      ' FilterValue is written as its number and MfrDate in MfrDateFormat, as the URI pattern
      ' requires.
      Return String.Format(UriRegexPatternPrefix & "{0:d}.{1}.{2}.{3}.{4:" & MfrDateFormat & "}.{5}",
                           FilterValue, ItemData, PlantCode, StationId, MfrDate, SerialNumber)
    End Function

    Public Function GetDisplayString() As String
      Return String.Format("{0}.{1}", ItemData, UniqueData)
    End Function

    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
      ' Any object that is not a MelleLioTag is passed on as Nothing. The base comparison decides
      ' how Nothing orders.
      Return CompareTo(TryCast(obj, MelleLioTag))
    End Function

    Public Overloads Function CompareTo(ByVal other As AIM128) As Integer Implements System.IComparable(Of AIM128).CompareTo
      Return CompareTo(CType(other, MelleLioTag))
    End Function

    Public Overloads Function Equals(ByVal other As AIM128) As Boolean Implements System.IEquatable(Of AIM128).Equals
      ' Equality is defined as the base comparison returning 0, so it always agrees with
      ' CompareTo.
      Return CompareTo(CType(other, MelleLioTag)) = 0
    End Function

    Public Overloads Shared Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
      Return MelleLioTag.Compare(v1, v2)
    End Function

    ' Verify the bit level representation of the tag is of the appropriate format
    Public Function IsValid() As Boolean
      ' Start with this and if ever false, then skip the remaining checks
      Dim ValueIsOK As Boolean = True

      ' Check the first reserved bits
      ValueIsOK = ValidateBits("Reserved_1", 0, 8, 0, 255)

      ' Check the process code
      If ValueIsOK Then ValueIsOK = ValidateBits("ProcessCode", 8, 6, MinProcessCode, MaxProcessCode)

      ' Check the paint count
      If ValueIsOK Then ValueIsOK = ValidateBits("PaintCount", 34, 5, MinPaintCount, MaxPaintCount)

      ' Check the part number
      If ValueIsOK Then ValueIsOK = IsPartNumberValid(GetBytes("PartNumber", 41, 72, MaxPartNumberLength))

      ' Check the second reserved bits
      If ValueIsOK Then ValueIsOK = ValidateBits("Reserved_2", 88, 9, 0, 511)

      ' Check the plant code
      If ValueIsOK Then ValueIsOK = ValidateBits("PlantCode", 97, 5, MinPlantCode, MaxPlantCode)

      ' Check the station id
      If ValueIsOK Then ValueIsOK = ValidateBits("StationId", 102, 5, MinStationId, MaxStationId)

      ' Check the mfr date
      If ValueIsOK Then ValueIsOK = IsMfrDateValid(CUShort(GetBits("MfrDate", 107, 16)))

      ' Check the serial number
      If ValueIsOK Then ValueIsOK = ValidateBits("SerialNumber", 130, 14, MinSerialNumber, MaxSerialNumber)

      Return ValueIsOK
    End Function


    ''' <summary>
    ''' Returns Nothing for null data or a wrong length instead of throwing.
    ''' </summary>
    Public Overloads Shared Function TryConvertTagDataToAIM128(ByVal Data As UShort()) As AIM128
      If Data Is Nothing Then
        Return Nothing
      ElseIf Data.Length <> (EPC_WORD_LENGTH + EPC_CONTENT_WORD_LENGTH + EPC_CRC_WORD_LENGTH) Then
        Return Nothing
      Else
        ' The PC word sits at index EPC_WORD_LENGTH. The content words start EPC_CRC_WORD_LENGTH
        ' words after it.
        Dim Gen2PC = Data(EPC_WORD_LENGTH)
        Dim EPCData = Data.GetSubset(EPC_WORD_LENGTH + EPC_CRC_WORD_LENGTH, EPC_CONTENT_WORD_LENGTH)

        ' Unlike the null and length checks, filter bits above 7 still throw from the constructor.
        Return New AIM128(Gen2PC, EPCData)
      End If
    End Function

    Public Overloads Shared Function TryConvertTagDataToAIM128(ByVal Gen2PC As UShort, ByVal EPCData As UShort()) As AIM128
      If EPCData Is Nothing Then
        Return Nothing
      ElseIf EPCData.Length <> (EPC_CONTENT_WORD_LENGTH + EPC_CRC_WORD_LENGTH) Then
        ' Only content plus CRC words are accepted here, with no leading words and no PC word.
        Return Nothing
      End If

      ' Returns Nothing when the data decodes to some other EPCEncoding type.
      Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), AIM128)
    End Function

    Public Overloads Shared Function TryConvertTagHexToAIM128(ByVal HexString As String) As AIM128
      If HexString.IsNullOrEmpty Then
        Return Nothing
      End If

      Return TryCast(TryConvertTagHexToEPCEncoding(HexString), AIM128)
    End Function

    Public Overloads Shared Function TryConvertRawURItoAIM128(ByVal RawURI As String) As AIM128
      If RawURI.IsNullOrEmpty Then
        Return Nothing
      End If

      Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), AIM128)
    End Function

    Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
      Try
        Dim Encoding As EPCEncoding = Nothing
        ' Encoding keeps whatever the call assigned. Any exception yields Nothing.
        TryTagHexToEPCEncoding(TagHex, Encoding)
        Return Encoding
      Catch ex As Exception
        TryConvertTagHexToEPCEncoding = Nothing
      End Try
    End Function

    Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UShort, ByVal EPCData As UShort()) As EPCEncoding
      Try
        ' PC as four hex digits, then the delimiter, then every data word as four hex digits with
        ' no separator. Example: PC &H3000 with words {&H1234, &HABCD} gives "3000", the
        ' delimiter, then "1234ABCD".
        Dim TagHex As String = String.Concat(
          Gen2PC.ToString("X4"),
          DelimitedList.Delimiter, EPCData.AsString("X4", ""))

        Dim Encoding As EPCEncoding = Nothing
        TryTagHexToEPCEncoding(TagHex, Encoding)

        Return Encoding
      Catch ex As Exception
        TryConvertTagDataToEPCEncoding = Nothing
      End Try
    End Function

    Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
      Try
        Dim Encoding As EPCEncoding = Nothing
        TryRawURIToEPCEncoding(RawURI, Encoding)

        Return Encoding
      Catch ex As Exception
        TryConvertRawURIToEPCEncoding = Nothing
      End Try
    End Function

    Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As AIM128
      ' The short form "aim-128:body" gets "urn:mellelio:tag:" prepended before it is matched.
      If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then
        Uri = String.Concat(UriMelleLioTagTypePrefix, Uri)
      End If
      Dim Tag As AIM128

      ' Parse the string to extract the fields
      If Regex.Match(Uri, UriRegexPatternTag).Success Then
        ' Split the tag body into its fields
        Dim Fields() = Uri.Split(New Char() {":"c})(4).Split(New Char() {"."c})
        ' The regex has already limited each numeric text to its field's range, so these
        ' conversions cannot overflow.
        Dim FilterValue As FilterValues = CByte(Fields(0))
        Dim ProcessCode As Byte = CByte(Fields(1))
        Dim PaintCount As Byte = CByte(Fields(2))
        Dim PartNumber As String = Fields(3)
        Dim PlantCode As Byte = CByte(Fields(4))
        Dim StationId As Byte = CByte(Fields(5))
        ' Kept as text so the string constructor parses it with MfrDateFormat.
        Dim MfrDateString As String = Fields(6)
        Dim SerialNumber As UShort = CUShort(Fields(7))

        Try
          Tag = New AIM128(FilterValue, ProcessCode, PaintCount,
                           PartNumber, PlantCode, StationId,
                           MfrDateString, SerialNumber)
        Catch ex As Exception
          Throw ex
        End Try
      Else
        ' Thrown for input that matches neither the full nor the short form.
        Throw New EPCTagURIInvalidException(EncodingScheme, Uri)
      End If

      Return Tag
    End Function

    ''' <summary>
    ''' Never throws. Any failure sets Tag to Nothing and returns False.
    ''' </summary>
    Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As AIM128) As Boolean
      Try
        Tag = ParseTagEncodingURI(Str)
        Return True
      Catch ex As Exception
        Tag = Nothing
        TryParseTagEncodingURI = False
      End Try
    End Function

    Public Shared Function FilterValueToAFI(ByVal FilterValue As FilterValues) As Byte
      ' Sets the ready-to-use flag alongside the filter value. AFIToFilterValue masks that flag
      ' back out.
      Return DSFID_READY_TO_USE Or CType(FilterValue, Byte)
    End Function

    Public Shared Function AFIToFilterValue(ByVal AFI As Byte) As FilterValues
      Return CType(AFI And AFI_FILTER_VALUE_BIT_MASK, FilterValues)
    End Function


    Public Shared Function FilterValueToGen2PC(ByVal FilterValue As FilterValues) As UShort
      ' Both calls derive the protocol-control value from the same argument.
      Dim Value As Byte = ProtocolControlToGen2PCAFIBits(FilterToProtocolControl(FilterValue))
      Return TS_UII_Length_Word_Header(Value, False, FilterToProtocolControl(FilterValue))
    End Function

    Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UShort) As FilterValues
      Return ProtocolControlToFilter(Gen2PCToProtocolControl(Gen2PC))
    End Function

    Public Shared Function IsValidGen2PC(ByVal Gen2PC As UShort) As Boolean
      ' Must have non-UM version of length/flag bits
      If Not Gen2PCToLengthAndFlagBits(Gen2PC) = TS_UII_Length_Word_Header(0) Then
        Return False
      End If

      ' Cannot have the security bit set
      If Not VerifyGen2PCSecurityBit(Gen2PC) Then
        Return False
      End If

      ' And must have the appropriate filter value
      Dim FilterValue As Byte = Gen2PCToProtocolControl(Gen2PC)
      Try
        ' Trial cast
        ValidateFilterValue(CType(FilterValue, FilterValues))
        FilterValueToAFI(FilterValue)

        ' Passed all tests
        Return True
      Catch ex As Exception
        ' Any exception from ValidateFilterValue or FilterValueToAFI counts as an invalid PC.
        Return False
      End Try
    End Function

    Public Shared Function IsValidStationId(ByVal StationId As Byte) As Boolean
      ' The range is inclusive, 1 to 31.
      Return ((StationId < MinStationId) Or (MaxStationId < StationId)) = False
    End Function
    Public Shared Function IsValidProcessCode(ByVal ProcCode As Byte) As Boolean
      ' ProcCode is a Byte, so only values above 63 fail.
      Return ((ProcCode < MinProcessCode) Or (MaxProcessCode < ProcCode)) = False
    End Function

#End Region


#Region "Implementation Details"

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

    Protected Overloads Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)
      ' FilterValues is based on Byte, so only values above 7 can fail.
      If FilterValue < MinFilterValue Or MaxFilterValue < FilterValue Then
        Throw New EPCFieldOutOfRangeException(EncodingScheme, "FilterType", FilterValue, MinFilterValue, MaxFilterValue)
      End If
    End Sub


    ''' <summary>
    ''' A part number is valid exactly when DecodePartNumber does not throw. That means the bytes
    ''' are not Nothing, there are at most 9 of them, and the decoded text contains "&lt;FNC1&gt;".
    ''' </summary>
    Protected Shared Function IsPartNumberValid(ByVal EncodedPartNumber As Byte()) As Boolean
      Dim ValueIsOK As Boolean = True
      Try
        DecodePartNumber(EncodedPartNumber)
      Catch ex As Exception
        Return False
      End Try

      Return ValueIsOK
    End Function

    Protected Shared Function EncodePartNumber(ByVal PartNumber As String) As Byte()
      If PartNumber.IsNullOrEmpty Then
        Throw New EPCFieldInvalidException(EncodingScheme, "PartNumber", PartNumber, "PartNumber cannot be null or empty.")
      ElseIf PartNumber.Length > MaxPartNumberLength Then
        ' More than 9 characters cannot fit the fixed 9-byte field.
        Throw New EPCFieldOutOfRangeException(EncodingScheme, "PartNumber", PartNumber, 1, MaxPartNumberLength)
      ElseIf PartNumber.ContainsIgnoreCase("<FNC1>") = False Then
        ' Reached when the text has no "<FNC1>" marker, matched without regard to case. Such a
        ' part number cannot be encoded.
        Throw New EPCFieldInvalidException(EncodingScheme, "PartNumber", PartNumber)
      End If

      ' Convert the characters to bytes
      Dim EncodedPartNumber As Byte() = System.Text.Encoding.ASCII.GetBytes(PartNumber)
      ' A shorter part number is padded at the front up to the maximum length
      If EncodedPartNumber.Length < MaxPartNumberLength Then
        ' Add the leading buffer
        EncodedPartNumber = ArrayEx.Concat(Of Byte)(New Byte(MaxPartNumberLength - EncodedPartNumber.Length - 1) {}, EncodedPartNumber)
      End If

      ' Example: "AB<FNC1>" has 8 characters, so one zero byte is prepended to give 9 bytes.
      Return EncodedPartNumber
    End Function

    ''' <summary>
    ''' Decode a part number from its encoded bytes.
    ''' </summary>
    ''' <param name="EncodedPartNumber">The encoded part number.</param>
    ''' <returns>The part number.</returns>
    Protected Shared Function DecodePartNumber(ByVal EncodedPartNumber() As Byte) As String
      If EncodedPartNumber Is Nothing Then
        Throw New EPCFieldInvalidException(EncodingScheme, "PartNumber", EncodedPartNumber, "PartNumber cannot be null or empty.")
      ElseIf EncodedPartNumber.Length > MaxPartNumberLength Then
        Throw New EPCFieldOutOfRangeException(EncodingScheme, "PartNumber", EncodedPartNumber, 1, MaxPartNumberLength)
      End If

      Dim PartNumber As String = ""
      Try
        For Each EncodedChar As Byte In EncodedPartNumber
          ' Bytes outside 32 to 127 are dropped. This strips the leading zero padding added by
          ' EncodePartNumber, and any other control byte is dropped silently.
          If MinPartNumberChar <= EncodedChar AndAlso EncodedChar <= MaxPartNumberChar Then
            PartNumber = String.Concat(PartNumber, Char.ConvertFromUtf32(System.Convert.ToInt32(EncodedChar)))
          End If
        Next
      Catch ex As Exception
        Throw New EPCFieldInvalidException(EncodingScheme, "PartNumber", EncodedPartNumber, "Unmapped character in PartNumber.")
      End Try

      ' The decoded text must contain "<FNC1>", matching the rule in EncodePartNumber. The match
      ' ignores case.
      If PartNumber.ContainsIgnoreCase("<FNC1>") = False Then
        Throw New EPCFieldInvalidException(EncodingScheme, "PartNumber", EncodedPartNumber, "PartNumber cannot be null or empty.")
      End If

      Return PartNumber
    End Function

    ''' <summary>
    ''' A date is valid exactly when DecodeMfrDate does not throw.
    ''' </summary>
    Protected Shared Function IsMfrDateValid(ByVal EncodedMfrDate As UShort) As Boolean
      Dim ValueIsOK As Boolean = True

      Try
        DecodeMfrDate(EncodedMfrDate)
      Catch ex As Exception
        Return False
      End Try

      Return ValueIsOK
    End Function

    Protected Shared Function EncodeMfrDate(ByVal MfrDate As Date) As UShort
      ' The bounds are midnight on 1 January of the first year and midnight on 31 December of the
      ' last year. A date on the last day with any later time of day lies above the upper bound
      ' and throws.
      If MfrDate < New Date(MinMfrDate.Year, 1, 1) _
      Or New Date(MaxMfrDate.Year, 12, 31) < MfrDate Then
        Throw New EPCFieldOutOfRangeException(EncodingScheme, "MfrDate", MfrDate, New Date(MinMfrDate.Year, 1, 1), New Date(MaxMfrDate.Year, 12, 31))
      End If

      ' The offset is at most 17 and fits in 7 bits. DayOfYear is 1 to 366 and fits in 9 bits.
      Dim Year As Integer = MfrDate.Year - MinMfrDate.Year
      Dim DayOfYear As Integer = MfrDate.DayOfYear

      ' Packs the year offset into the top 7 bits and the day of year into the low 9 bits.
      ' Example: 2031-12-31 has offset 17 and day 365, so 17 * 512 + 365 = 9069.
      Return CUShort(Year << 9 Or DayOfYear)
    End Function

    Protected Shared Function DecodeMfrDate(ByVal EncodedMfrDate As UShort) As Date
      ' Reverses EncodeMfrDate. Example: 544 >> 9 = 1, which gives 2015, and 544 And 511 = 32,
      ' which gives 1 February.
      Dim YearBits As Integer = CUShort(EncodedMfrDate >> 9) And 127
      Dim Year As Integer = MinMfrDate.Year + YearBits
      Dim DayOfYear As Integer = EncodedMfrDate And 511

      ' Day 0 is rejected, and day 366 passes only when the decoded year is a leap year, because it
      ' is compared against that year's own 31 December.
      If DayOfYear < 1 OrElse DayOfYear > New Date(Year, 12, 31).DayOfYear Then
        Throw New EPCFieldInvalidException(EncodingScheme, "MfrDate", EncodedMfrDate, "Out of range mfr date.")
      End If

      Dim TempDate As New Date(Year, 1, 1)
      ' Day 1 must map to 1 January, hence the minus one.
      TempDate = TempDate.AddDays(DayOfYear - 1)
      ' Seven year bits can reach 127, which is year 2141, so this check rejects decoded years
      ' after MaxMfrDate.
      If TempDate < New Date(MinMfrDate.Year, 1, 1) _
      OrElse New Date(MaxMfrDate.Year, 12, 31) < TempDate Then
        Throw New EPCFieldOutOfRangeException(EncodingScheme, "MfrDate", EncodedMfrDate, New Date(MinMfrDate.Year, 1, 1), New Date(MaxMfrDate.Year, 12, 31))
      End If

      Return TempDate
    End Function

#End Region

  End Class
End Namespace
