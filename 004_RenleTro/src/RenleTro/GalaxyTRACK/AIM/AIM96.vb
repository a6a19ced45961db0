Imports System.Text.RegularExpressions
Imports RenleTro.GalaxyTRACK.AIM.MelleLio
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.EPCEncoding
Imports RenleTro.Utility

Namespace RenleTro.GalaxyTRACK.AIM

    ''' <summary>
    ''' GalaxyTRACK specific AIM-96 implementation.
    ''' </summary>
    <CLSCompliant(False)>
    Public Class AIM96
        Inherits MelleLioTag
        Implements IComparable(Of AIM96), IEquatable(Of AIM96)

#Region "Fields"

        ''' <summary>
        ''' The total number of bits for this tag format.
        ''' </summary>
        Public Const NumBits As Integer = 96

        Public Const EncodingScheme As String = "AIM-96"

        Public Const UriTagType As String = "aim-96"
        Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:" & UriTagType & ":"

#Region " Field Regex "

        ''' <summary>
        ''' The URI form accepts filter values 0-3 only, even though the enum and MaxFilterValue go
        ''' up to 7.
        ''' </summary>
        Private Const rxFilter = "[0-3]"
        Private Const rxProc = "[0-7]"
        Private Const rxPaint = "([0-9]|[1-2][0-9]|3[0-1])"
        ''' <summary>
        ''' Four to nine digits, with no upper value check. A part number below 1000 must be zero
        ''' padded in a URI, for example 42 as "0042".
        ''' </summary>
        Private Const rxPart = "[0-9]{4,9}"
        Private Const rxPlant = "([1-9]|[1-2][0-9]|3[0-1])"
        Private Const rxStation = "([1-9]|[1-2][0-9]|3[0-1])"
        ''' <summary>
        ''' Each part is only bounded loosely. Dates such as 2015-02-31 get past the regex and are
        ''' rejected by TryParseExact in the string-date constructor.
        ''' </summary>
        Private Const rxDate = "(201[4-9]|202[0-9]|203[0-1])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])"
        ''' <summary>
        ''' Accepts 1 through 16383 with no leading zeros, the same range as
        ''' MinSerialNumber..MaxSerialNumber.
        ''' </summary>
        Private Const rxSer = "([1-9]|[1-9][0-9]|[1-9][0-9][0-9]|[1-9][0-9][0-9][0-9]|1[0-5][0-9][0-9][0-9]|16[0-2][0-9][0-9]|163[0-7][0-9]|1638[0-3])"

#End Region

        ''' <summary>
        ''' Eight dot-separated fields in this order. ParseTagEncodingURI reads them back as
        ''' Fields(0) through Fields(7).
        ''' </summary>
        Public Const UriRegexPatternTagBody As String = rxFilter & "\." & rxProc & "\." & rxPaint & "\." & rxPart & "\." & rxPlant & "\." & rxStation & "\." & rxDate & "\." & rxSer
        ''' <summary>
        ''' (?i) makes only the prefix case-insensitive. (?-i) turns it off for the numeric body.
        ''' </summary>
        Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"
        Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"

#Region " Field Values "

#Region " Named Enumerations "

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

        Public Enum ProcessCodes As Byte
            Raw = 0
            Routed = 1
            Painted = 2
            MultiPassPainted = 3
            _Reserved_4 = 4
            _Reserved_5 = 5
            _Reserved_6 = 6
            _Reserved_7 = 7
        End Enum

#End Region

        Public Const MinFilterValue As Byte = 0
        Public Const MaxFilterValue As Byte = 7
        Public Const MinProcCode As Byte = 0
        Public Const MaxProcCode As Byte = 7
        Public Const MinPaintCount As Byte = 0
        Public Const MaxPaintCount As Byte = 31
        Public Const MinPartNumberValue As UInt32 = 0
        Public Const MaxPartNumberValue As UInt32 = 999999999
        Public Const MinPlantCode As Byte = 1
        Public Const MaxPlantCode As Byte = 31
        Public Const MinStationId As Byte = 1
        Public Const MaxStationId As Byte = 31
        Public Const MinSerialNumber As UInt16 = 1
        Public Const MaxSerialNumber As UInt16 = 16383
        Public Const MfrDateFormat As String = "yyyy-MM-dd"
        Public Const MinMfrDate As Date = #1/1/2014#
        Public Const MaxMfrDate As Date = #12/31/2031#

#End Region

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Copy constructor. Makes a deep copy of the source data into this instance.
        ''' </summary>
        ''' <param name="AIMTag">The tag to copy.</param>
        Public Sub New(ByVal AIMTag As AIM96)
            ' The values are read through the getters, so an out-of-range source throws instead of
            ' being copied. Reserved_1 and Reserved_2 are not passed, so they are not taken from
            ' the source.
            Me.New(AIMTag.FilterValue, AIMTag.ProcCode, AIMTag.PaintCount, AIMTag.PartNumber, AIMTag.PlantCode, AIMTag.StationId, AIMTag.MfrDate, AIMTag.SerialNumber)
        End Sub

        Public Sub New(
            ByVal FilterValue As FilterValues,
            ByVal ProcCode As ProcessCodes,
            ByVal PaintCount As Byte,
            ByVal PartNumber As UInt32,
            ByVal PlantCode As Byte,
            ByVal StationId As Byte,
            ByVal MfrDate As Date,
            ByVal SerialNumber As UInt16)
            ' The base receives the filter value unchecked. The FilterValue setter below is what
            ' enforces 0-7.
            MyBase.New(NumBits, CType(FilterValue, UInt16))
            '... Validate and set each field
            Me.FilterValue = FilterValue
            Me.ProcCode = ProcCode
            Me.PaintCount = PaintCount
            Me.PartNumber = PartNumber
            Me.PlantCode = PlantCode
            Me.StationId = StationId
            Me.MfrDate = MfrDate
            Me.SerialNumber = SerialNumber
        End Sub

        Public Sub New(
            ByVal FilterValue As FilterValues,
            ByVal ProcCode As ProcessCodes,
            ByVal PaintCount As Byte,
            ByVal PartNumber As UInt32,
            ByVal PlantCode As Byte,
            ByVal StationId As Byte,
            ByVal MfrDateString As String,
            ByVal SerialNumber As UInt16)
            MyBase.New(NumBits, CType(FilterValue, UInt16))
            Try
                '... Validate then set each field
                Me.FilterValue = FilterValue
                Me.ProcCode = ProcCode
                Me.PaintCount = PaintCount
                Me.PartNumber = PartNumber
                Me.PlantCode = PlantCode
                Me.StationId = StationId
                '... Set date last...in case it fails so we don't set others.
                ' -- Temp holder
                Dim TestDate As Date = Date.MinValue
                ' -- Attempt string conversion
                If Not Date.TryParseExact(MfrDateString, MfrDateFormat, Nothing, Globalization.DateTimeStyles.None, TestDate) Then
                    ' For example, "2015-02-30" or a string not in yyyy-MM-dd form ends up here
                    ' and is reported under the MfrDate field.
                    Throw New EPCFieldInvalidException(EncodingScheme, "MfrDate", MfrDateString)
                End If
                ' -- If successful, assign
                Me.MfrDate = TestDate
                ' -- Assign Serial Number if all else works
                Me.SerialNumber = SerialNumber
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        '... Note: This constructor is poorly implemented so it is simply marked internal when it should be protected
        Protected Friend Sub New()
            '... Initialize to the filter value for single items and a serial data array for the filter value
            Me.New(FilterValues.SingleItem, New UInt16() {&H2000, &H0, &H0, &H0, &H0, &H0})
        End Sub

        '... Note: This constructor is poorly implemented so it is simply marked internal when it should be protected
        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            Dim FilterValue As Byte = GetGen2PCFilterValue(Gen2PC)
            ' Only filter values 0 through 7 pass. Anything else throws ArgumentException before
            ' SetData stores the data.
            Select Case FilterValue
                Case FilterValues.SingleItem, FilterValues.Grouping, FilterValues.Pallet, FilterValues._Reserved_3, FilterValues._Reserved_4, FilterValues._Reserved_5, FilterValues._Reserved_6, FilterValues._Reserved_7
                Case Else
                    Throw New ArgumentException(String.Format("FilterValue from Gen2PC (0x{0:X4}) does not adhere to the AIM-96 specification [{1}].", Gen2PC, FilterValue))
            End Select
            SetData(NumBits, Gen2PC, EPCData)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Used to provide a coarse filter/selection of tags. Also known as the Application Family Identifier (AFI).
        ''' </summary>
        ''' <remarks>
        ''' FilterValues specify the number of items represented by or contained within the AIM-96 instance.
        ''' </remarks>
        Public Property FilterValue As FilterValues
            Get
                ' Reading validates as well, so a stored value outside 0-7 surfaces as
                ' EPCFieldInvalidException instead of an unnamed enum value.
                Dim Ret As FilterValues = CType(GetFilterValueBits(), FilterValues)
                ValidateFilterValue(Ret)
                Return Ret
            End Get
            Set(ByVal value As FilterValues)
                ValidateFilterValue(value)
                mProtocolControl = CType(value, UInt16)
            End Set
        End Property

        ''' <summary>
        ''' 2-bits. Reserved for future use.
        ''' </summary>
        Public Property Reserved_1 As Byte '2-bits
            Get
                ' The setter accepts 0-3, but IsValid requires 0.
                Return CByte(GetUnsignedValue("Reserved_1", 3, 2, 0, 3))
            End Get
            Set(ByVal value As Byte)
                SetUnsignedValue("Reserved_1", 3, 2, 0, 3, value)
            End Set
        End Property

        ''' <summary>
        ''' 3-bits. Identifies type of process in manufacturing cycle.
        ''' </summary>
        Public Property ProcCode As ProcessCodes '3-bits
            Get
                Return CType(CByte(GetUnsignedValue("ProcCode", 5, 3, MinProcCode, MaxProcCode)), ProcessCodes)
            End Get
            Set(ByVal value As ProcessCodes)
                ' The reserved codes 4-7 are accepted, since the range is the full 3 bits.
                SetUnsignedValue("ProcCode", 5, 3, MinProcCode, MaxProcCode, CByte(value))
            End Set
        End Property

        ''' <summary>
        ''' 5-bits. Number of times a vehicle has passed through the paint shop.
        ''' </summary>
        Public Property PaintCount As Byte '5-bits
            Get
                Return CByte(GetUnsignedValue("PaintCount", 8, 5, MinPaintCount, MaxPaintCount))
            End Get
            Protected Set(ByVal value As Byte)
                ' After construction, PaintCount can only be changed by this class or its
                ' subclasses.
                SetUnsignedValue("PaintCount", 8, 5, MinPaintCount, MaxPaintCount, value)
            End Set
        End Property

        ''' <summary>
        ''' 30-bits. DECIMAL encoding of the part number.
        ''' </summary>
        Public Property PartNumber As UInt32 '30-bits
            Get
                Return CUInt(GetUnsignedValue("PartNumber", 13, 30, MinPartNumberValue, MaxPartNumberValue))
            End Get
            Set(ByVal value As UInt32)
                ' 30 bits could hold up to 1073741823. The cap of 999999999 keeps the value to
                ' nine decimal digits, which is what rxPart allows.
                SetUnsignedValue("PartNumber", 13, 30, MinPartNumberValue, MaxPartNumberValue, value)
            End Set
        End Property

        ''' <summary>
        ''' 3-bits. Reserved for future use.
        ''' </summary>
        Public Property Reserved_2 As UInt16 '3-bits
            Get
                ' The setter accepts 0-7, but IsValid requires 0.
                Return CUShort(GetUnsignedValue("Reserved_2", 48, 3, 0, 7))
            End Get
            Set(ByVal value As UInt16)
                SetUnsignedValue("Reserved_2", 48, 3, 0, 7, value)
            End Set
        End Property

        ''' <summary>
        ''' 5-bits. Provides a coarse location for the point of manufacture.
        ''' </summary>
        Public Property PlantCode As Byte '5-bits
            Get
                ' Five bits hold 0-31. 0 is rejected by MinPlantCode.
                Return CByte(GetUnsignedValue("PlantCode", 51, 5, MinPlantCode, MaxPlantCode))
            End Get
            Set(ByVal value As Byte)
                SetUnsignedValue("PlantCode", 51, 5, MinPlantCode, MaxPlantCode, value)
            End Set
        End Property

        ''' <summary>
        ''' 5-bits. Provides a location identification for manufacturing capital equipment.
        ''' </summary>
        Public Property StationId As Byte '5-bits
            Get
                ' Five bits hold 0-31. 0 is rejected by MinStationId.
                Return CByte(GetUnsignedValue("StationId", 61, 5, MinStationId, MaxStationId))
            End Get
            Set(ByVal value As Byte)
                SetUnsignedValue("StationId", 61, 5, MinStationId, MaxStationId, value)
            End Set
        End Property

        ''' <summary>
        ''' 16-bits. Manufacturing date.
        ''' </summary>
        Public Property MfrDate As Date '16-bits (7-bit year and 9-bit day of year)
            Get
                Return GetDate("MfrDate", 66, 16, AddressOf DecodeMfrDate)
            End Get
            Set(ByVal value As Date)
                SetDate("MfrDate", 66, 16, AddressOf EncodeMfrDate, value)
            End Set
        End Property

        ''' <summary>
        ''' 7-bits. Years elapsed since the minimum manufacturing date.
        ''' </summary>
        Public ReadOnly Property YearValue As Byte '7-bits (127)
            Get
                ' Offset from 2014. For example, a date in 2016 gives 2.
                Return CByte(MfrDate.Year - MinMfrDate.Year)
            End Get
        End Property

        ''' <summary>
        ''' 9-bits. Day of the year of the manufacturing date.
        ''' </summary>
        ''' <seealso cref="YearValue"/>
        Public ReadOnly Property DayOfYear As UInt16 '9-bits (511)
            Get
                ' 1-365, or 366 in leap years.
                Return CUShort(MfrDate.DayOfYear)
            End Get
        End Property

        ''' <summary>
        ''' 14-bits. Serial number.
        ''' </summary>
        Public Property SerialNumber As UInt16 '14-bits
            Get
                ' Fourteen bits hold 0-16383. 0 is rejected by MinSerialNumber.
                Return CUShort(GetUnsignedValue("SerialNumber", 82, 14, MinSerialNumber, MaxSerialNumber))
            End Get
            Set(ByVal value As UInt16)
                SetUnsignedValue("SerialNumber", 82, 14, MinSerialNumber, MaxSerialNumber, value)
            End Set
        End Property

        Public ReadOnly Property UniqueId As UInt64
            Get
                ' Offset 38 plus 58 bits runs to the end of the 96-bit tag.
                Return GetUnsignedValue("UniqueId", 38, 58)
            End Get
        End Property

        ''' <summary>
        ''' Item Data for AIM-96.
        ''' Format: ProcCode.PaintCount.PartNum
        ''' </summary>
        Public ReadOnly Property ItemData As String
            Get
                ' String.Format writes ProcCode by its enum name, for example "Painted.3.12345",
                ' not its number. The result is not URI body syntax.
                Return String.Format("{0}.{1}.{2}", ProcCode, PaintCount, PartNumber)
            End Get
        End Property

        ''' <summary>
        ''' Unique Data for AIM-96.
        ''' Format: PlantCode.StationID.MfrDate.SerialNum
        ''' </summary>
        Public ReadOnly Property UniqueData As String
            Get
                ' MfrDate is formatted with the current culture's default date and time pattern,
                ' not MfrDateFormat.
                Return String.Format("{0}.{1}.{2}.{3}", PlantCode, StationId, MfrDate, SerialNumber)
            End Get
        End Property

#End Region

#Region "Methods"

#Region "Public"

        ''' <summary>
        ''' Overridden from the MelleLioTag interface. Produces the encoding string for AIM-96.
        ''' Format: FilterValue-ItemData.UniqueData
        ''' </summary>
        Public Overrides Function GetEncodingString() As String
            ' FilterValue is also written by name. For example, "SingleItem-Painted.3.12345..." is
            ' produced.
            Return String.Format("{0}-{1}.{2}", FilterValue, Me.ItemData, Me.UniqueData)
        End Function

        ''' <summary>
        ''' Produces the display string for AIM96 instance.
        ''' </summary>
        Public Function GetDisplayString() As String
            Return String.Format("{0}.{1}", ItemData, UniqueData)
        End Function

#Region " Comparable Interface "

        ''' <summary>
        ''' Default comparison implementation against any object.
        ''' </summary>
        ''' <param name="obj">The object to compare with.</param>
        Public Function CompareTo(ByVal obj As Object) As Integer
            Return CompareTag(Me, TryCast(obj, MelleLioTag))
        End Function

        ''' <summary>
        ''' Default comparison implementation for the IComparable(Of AIM96) interface.
        ''' </summary>
        ''' <param name="other">The tag to compare with.</param>
        Public Function CompareTo(ByVal other As AIM96) As Integer Implements System.IComparable(Of AIM96).CompareTo
            Return CompareTag(Me, other)
        End Function

#End Region

#Region " Equality Interface "

        ''' <summary>
        ''' Default Equals implementation for the IEquatable(Of AIM96) interface.
        ''' </summary>
        ''' <param name="other">The tag to compare with.</param>
        Public Overloads Function Equals(ByVal other As AIM96) As Boolean Implements System.IEquatable(Of AIM96).Equals
            Return (CompareTag(Me, other) = 0)
        End Function

#End Region

#Region " Sorting Interface "

        ''' <summary>
        ''' Implementation of the MelleLioTag.Compare class. Ensures standard sorting.
        ''' </summary>
        Public Overloads Shared Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
            Return MelleLioTag.Compare(v1, v2)
        End Function

#End Region

        ''' <summary>
        ''' Tests the validity of the object and its contents as defined by AIM.
        ''' </summary>
        Public Function IsValid() As Boolean
            ' AndAlso stops at the first failing check, so the later fields are not read once one
            ' fails.
            Dim ret As Boolean = True '... assume true always and test through each test
            '... Reserved bits must be 0
            ret = ret AndAlso IsUnsignedValueInRange("Reserved_1", 3, 2, 0, 0)
            '... ProcCode range 0-7
            ret = ret AndAlso IsUnsignedValueInRange("ProcCode", 5, 3, MinProcCode, MaxProcCode)
            '... Paint Count range 0-31
            ret = ret AndAlso IsUnsignedValueInRange("PaintCount", 8, 5, MinPaintCount, MaxPaintCount)
            '... Part Number Range 0-999999999
            ret = ret AndAlso IsUnsignedValueInRange("PartNumber", 13, 30, MinPartNumberValue, MaxPartNumberValue)
            '... Reserved bits must be 0
            ret = ret AndAlso IsUnsignedValueInRange("Reserved_2", 48, 3, 0, 0)
            '... Plant code range 1-31
            ret = ret AndAlso IsUnsignedValueInRange("PlantCode", 51, 5, MinPlantCode, MaxPlantCode)
            '... Station Id range 1-31
            ret = ret AndAlso IsUnsignedValueInRange("StationId", 61, 5, MinStationId, MaxStationId)
            '... Mfr. Date must be valid
            ret = ret AndAlso IsMfrDateValid(CUShort(GetUnsignedValue("MfrDate", 66, 16)))
            '... Serial number range 1-16383
            ret = ret AndAlso IsUnsignedValueInRange("SerialNumber", 82, 14, MinSerialNumber, MaxSerialNumber)
            Return ret
        End Function

        ''' <summary>
        ''' Method to attempt to convert a data array to an AIM-96 instance. If null is returned on
        ''' attempt, failed.
        ''' </summary>
        ''' <param name="Data">Data in array format (Gen2 PC as first word)</param>
        Public Shared Function TryConvertTagDataToAIM96(ByVal Data() As UInt16) As AIM96
            Dim RetVal As AIM96 = Nothing
            '... Check for case of data array null or Gen2 PC only
            If Data Is Nothing Then
                Return Nothing
            ElseIf Data.Length <> (AIM96.NumBits \ 16) + 1 Then
                Return Nothing
            Else
                Dim Gen2PC As UInt16 = Data(0)
                ' The six words after the PC.
                Dim EPCData() As UInt16 = ArrayEx.GetSubset(Data, 1, 6)
                '... Create via TryConvertTagEPCEncoding method
                RetVal = TryConvertTagDataToAIM96(Gen2PC, EPCData)
            End If
            '' Return possibility of failure to convert
            Return RetVal
        End Function

        ''' <summary>
        ''' Method to attempt to convert a data array to an AIM-96 instance. If null is returned on
        ''' attempt, failed.
        ''' </summary>
        Public Shared Function TryConvertTagDataToAIM96(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As AIM96
            Dim RetVal As AIM96 = Nothing
            '' Use EPCEncoding Method to determine indentity and convert to Tag type so we capture
            '' our casting once here and can return nothing on failure,
            If EPCData Is Nothing Then
                Return Nothing
            ElseIf EPCData.Length <> (AIM96.NumBits \ 16) Then '... the EPC Data portion only, without the PC
                Return Nothing
            Else
                ' TryCast gives Nothing when the data decodes to a different encoding scheme.
                RetVal = TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), AIM96)
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Method to attempt to convert an encoding hex string to an AIM-96 instance. If null is returned on
        ''' attempt, failed.
        ''' </summary>
        Public Shared Function TryConvertTagHexToAIM96(ByVal HexString As String) As AIM96
            Dim RetVal As AIM96 = Nothing
            If String.IsNullOrEmpty(HexString) Then
                Return Nothing
            Else
                ' TryCast gives Nothing when the hex decodes to a different encoding scheme.
                RetVal = TryCast(EPCEncoding.TryConvertTagHexToEPCEncoding(HexString), AIM96)
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Method to attempt to convert a raw URI to an AIM-96 instance. If null is returned on
        ''' attempt, failed.
        ''' </summary>
        Public Shared Function TryConvertRawURItoAIM96(ByVal RawURI As String) As AIM96
            Dim RetVal As AIM96 = Nothing
            If String.IsNullOrEmpty(RawURI) Then
                Return Nothing
            Else
                ' TryCast gives Nothing when the URI decodes to a different encoding scheme.
                RetVal = TryCast(EPCEncoding.TryConvertRawURItoEPCEncoding(RawURI), AIM96)
            End If
            Return RetVal
        End Function

#Region " Tag Conversion Utilities "

        '...These following routines are all reflected in EPCEncoding but return the actual object itself for speed.

        ''' <summary>
        ''' Method to attempt to convert an encoding hex string to EPCEncoding. If null is returned on
        ''' attempt, failed.
        ''' </summary>
        ''' <remarks>
        ''' This method is cloned to EPCEncoding TryConvertTagHex...
        ''' </remarks>
        Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
            Try
                Dim RetEncoding As EPCEncoding = Nothing
                ' Any exception becomes Nothing, so callers see only Nothing on failure.
                EPCEncoding.TryParseTagEncodingHex(TagHex, RetEncoding)
                Return RetEncoding
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Method to attempt to convert a data array to an EPCEncoding instance. If null is returned on
        ''' attempt, failed.
        ''' </summary>
        ''' <remarks>
        ''' This method is cloned to EPCEncoding TryConvertTagData...
        ''' </remarks>
        Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
            Try
                ' Each word is padded to four hex digits. For example, PC 0x3000 and words
                ' {0x0001, 0x00AB, ...} give "30000001" & "00AB..." and so on, which is 24 digits
                ' for six words.
                Dim TagHex As String = Gen2PC.ToString("X4") & ArrayEx.AsString(EPCData, "X4", "")
                Dim RetEncoding As EPCEncoding = Nothing
                EPCEncoding.TryParseTagEncodingHex(TagHex, RetEncoding)
                Return RetEncoding
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Method to attempt to convert a raw URI to an EPCEncoding instance. If null is returned on
        ''' attempt, failed.
        ''' </summary>
        ''' <remarks>
        ''' This method is cloned to EPCEncoding TryConvertRawUri...
        ''' </remarks>
        Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
            Try
                Dim RetEncoding As EPCEncoding = Nothing
                EPCEncoding.TryParseTagEncodingUri(RawURI, RetEncoding)
                Return RetEncoding
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Parses an encoding URI and returns the AIM96 instance.
        ''' Also accepts an unprefixed version (omitting urn:mellelio:tag:).
        ''' </summary>
        Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As AIM96
            ' StartsWith is case-sensitive here, so only the lowercase short form gets the prefix.
            ' Any other casing has to pass the full pattern as it stands.
            If Uri.StartsWith(UriTagType & ":") Then
                Uri = UriMelleLioTagTypePrefix & Uri
            End If
            If Regex.IsMatch(Uri, UriRegexPatternTag) Then
                ' "urn:mellelio:tag:aim-96:body" splits on ':' into five parts, with the body at
                ' index 4. The date uses '-', so it adds no extra ':' or '.' splits.
                Dim Fields() As String = Uri.Split(":"c)(4).Split("."c)
                ' The regex has already bounded every field, so none of these Parse calls can
                ' overflow its type. The largest part number, 999999999, fits in UInt32.
                Dim Filter As FilterValues = CType(Byte.Parse(Fields(0)), FilterValues)
                Dim Proc As ProcessCodes = CType(Byte.Parse(Fields(1)), ProcessCodes)
                Dim Paint As Byte = Byte.Parse(Fields(2))
                Dim Part As UInt32 = UInt32.Parse(Fields(3))
                Dim Plant As Byte = Byte.Parse(Fields(4))
                Dim Station As Byte = Byte.Parse(Fields(5))
                Dim DateString As String = Fields(6)
                Dim Serial As UInt16 = UInt16.Parse(Fields(7))
                Try
                    Return New AIM96(Filter, Proc, Paint, Part, Plant, Station, DateString, Serial)
                Catch ex As Exception
                    Throw ex
                End Try
            Else
                Throw New EPCFieldInvalidException(EncodingScheme, Uri)
            End If
        End Function

        Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As AIM96) As Boolean
            Try
                ' A null Str throws inside ParseTagEncodingURI and is caught below. It is logged
                ' and returns False like any other failure.
                Tag = ParseTagEncodingURI(Str)
                Return True
            Catch ex As Exception
                Logging.Log.Logger.LogException(ex)
                Tag = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' GT CONVERSION CALCULATIONS
        ''' Utility conversion for Filter Value to AFI. 
        ''' Filter Values represent the number of items a tag represents.
        ''' AFI has code only for one to many items represernted (02 Multi-Item).
        ''' GalaxyTRACK interpretation of AFI code 02 is Pallet in this case.
        ''' </summary>
        Public Shared Function FilterValueToAFI(ByVal FilterValue As FilterValues) As Byte
            ' Bit 1 is always set. SingleItem (0) gives 2, Grouping (1) gives 3 and Pallet (2)
            ' gives 2. AFIToFilterValue turns 2 back into Pallet, so SingleItem does not survive
            ' the round trip.
            Return CByte(&H2 Or CByte(FilterValue))
        End Function

        ''' <summary>
        ''' Shared utility to convert an AFI to a FilterValue.
        ''' Any AFI with bits '02' is a pallet, others int equal
        ''' if less than 3.
        ''' </summary>
        Public Shared Function AFIToFilterValue(ByVal AFI As Byte) As FilterValues
            ' Only the low two bits are kept, so the result is 0-3. For example, 0x0E gives 2
            ' (Pallet).
            Return CType(CByte(AFI And &H3), FilterValues)
        End Function

        ''' <summary>
        ''' Utiltiy function to merge filter value and protocol control
        ''' bits to form a Gen2PC. Always sets UII size at 96-bits.
        ''' </summary>
        Public Shared Function FilterValueToGen2PC(ByVal FilterValue As FilterValues) As UInt16
            Return EPCEncoding.GetGen2PCFromFilterValue(CByte(ProtocolControlBits), True, CByte(FilterValue))
        End Function

        ''' <summary>
        ''' Utiltiy function to split the filter value from a Gen2PC.
        ''' </summary>
        Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UInt16) As FilterValues
            Return CType(EPCEncoding.GetGen2PCFilterValue(Gen2PC), FilterValues)
        End Function

        Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean
            ' The protocol control bits must equal ProtocolControlBits, and the UII size flag must
            ' be set.
            If Not EPCEncoding.GetGen2PCProtocolControl(Gen2PC) = CByte(ProtocolControlBits) Then
                Return False
            ElseIf Not EPCEncoding.GetGen2PCUiiSize(Gen2PC) Then
                Return False
            Else
                '... SUccessfully tested protocol control bits and uii size flag. Now test for valid filter value
                Dim FilterValue As Byte = EPCEncoding.GetGen2PCFilterValue(Gen2PC)
                '... Test its validity by attempting conversion. ValidateFilterValue throws exception if illegal
                Try
                    Dim FilterType As FilterValues = CType(FilterValue, FilterValues)
                    ValidateFilterValue(FilterType)
                Catch ex As Exception
                    Logging.Log.Logger.LogException(ex)
                    Return False
                End Try
            End If
            Return True
        End Function

        Public Shared Function IsValidStationId(ByVal StationId As Byte) As Boolean
            ' Same 1-31 range as the StationId property and rxStation.
            If StationId < MinStationId OrElse StationId > MaxStationId Then
                Return False
            Else
                Return True
            End If
        End Function

#End Region

#Region "Protected"

        Protected Overrides ReadOnly Property _EncodingScheme As String
            Get
                Return AIM96.EncodingScheme
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriTagType As String
            Get
                Return AIM96.UriTagType
            End Get
        End Property

        ''' <summary>
        ''' FilterValue Validation routine.
        ''' </summary>
        ''' <param name="FilterValue">The filter value to validate.</param>
        Protected Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)
            ' Byte-backed enum values from 8 to 255 can arrive here through CType, and they throw.
            If FilterValue < AIM96.MinFilterValue Or AIM96.MaxFilterValue < FilterValue Then
                Throw New EPCFieldInvalidException(EncodingScheme, "FilterValue", FilterValue, AIM96.MinFilterValue, AIM96.MaxFilterValue)
            End If
        End Sub

        ''' <summary>
        ''' Validates a manufacturing date. Returns false on error.
        ''' </summary>
        ''' <param name="EncodedMfrDate">The encoded manufacturing date.</param>
        Protected Shared Function IsMfrDateValid(ByVal EncodedMfrDate As UInt16) As Boolean
            Dim ret As Boolean = False
            Try
                '... Simply attempt to decode a mfr date. Function throws exception if illegal
                DecodeMfrDate(EncodedMfrDate)
                ret = True
            Catch ex As Exception
                Logging.Log.Logger.LogException(ex)
                Return False
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Encoding function from Mfr Date to its encoded representation.
        ''' </summary>
        ''' <param name="MfrDate">The manufacturing date.</param>
        Protected Shared Function EncodeMfrDate(ByVal MfrDate As Date) As UInt16
            ' -- Validate dates within range
            If MfrDate < MinMfrDate Or MaxMfrDate < MfrDate Then
                ' The bounds include their own days but compare full Date values. A time of day on
                ' 2031-12-31 is later than MaxMfrDate and throws. The time is otherwise dropped by
                ' the encoding.
                Throw New EPCFieldInvalidException(EncodingScheme, "MfrDate", MfrDate,
                    MinMfrDate, MaxMfrDate)
            End If

            '... Top seven bits
            Dim YearPart As Integer = MfrDate.Year - AIM96.MinMfrDate.Year

            ' -- Low nine bits
            Dim DayPart As Integer = MfrDate.DayOfYear

            ' Year offset above the day bits, day of year below. For example, 2014-03-01 gives 0
            ' << 9 Or 60 = 60, and 2015-01-01 gives 1 << 9 Or 1 = 513 (0x201).
            Return CUShort((YearPart << 9) Or DayPart)
        End Function

        ''' <summary>
        ''' Reverse of encoding function. From encoded value to standard Date instance.
        ''' </summary>
        ''' <param name="EncodedMfrDate">The encoded manufacturing date.</param>
        Protected Shared Function DecodeMfrDate(ByVal EncodedMfrDate As UInt16) As Date
            ' Only the low 9 bits hold the day of year; the 7 bits above them give the year offset
            ' from MinMfrDate. For example, 0x201 decodes to year 2015, day 1, which is
            ' 2015-01-01.
            Dim YearPart As Integer = CUShort(EncodedMfrDate >> 9)
            Dim IntYear As Integer = AIM96.MinMfrDate.Year + YearPart
            Dim IntDayOfYear As Integer = EncodedMfrDate And &H1FF
            ' Day 0 is rejected, and 366 is allowed only in leap years. For example, day 366 with
            ' year 2014 throws, while day 366 in 2016 is December 31.
            If IntDayOfYear < 1 OrElse IntDayOfYear > CInt(IIf(Date.IsLeapYear(IntYear), 366, 365)) Then
                Throw New EPCFieldInvalidException(EncodingScheme, "EncodedMfrDate", EncodedMfrDate,
                    "Day of year out of range for year part.")
            End If
            Dim NewDate As New Date(IntYear, 1, 1)
            ' Day 1 is January 1, so one day less is added than the day number.
            NewDate = NewDate.AddDays(IntDayOfYear - 1)
            '... Validate within expected range
            If NewDate < MinMfrDate OrElse
                    NewDate > MaxMfrDate Then
                Throw New EPCFieldInvalidException(EncodingScheme, "MfrDate", EncodedMfrDate,
                    MinMfrDate, MaxMfrDate)
            End If
            Return NewDate
        End Function

#End Region

#End Region

    End Class

End Namespace
