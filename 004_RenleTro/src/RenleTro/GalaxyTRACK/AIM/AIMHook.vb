' Models one 96-bit tag type as a subtype of MelleLioTag: header, subheader, plant code, paint
' line, hook number and reserved bits are kept as named fields in the base class's bit layout and
' reached through GetFieldULong and SetFieldULong. Tags are built from field values, from a PC
' word plus five EPC words (which must carry header 4), from hex strings, or from URIs such as
' "urn:mellelio:tag:aim-hook:4.1.3.2.17". The Try converters return Nothing on bad input, while
' ParseTagEncodingURI throws. Range checking happens in IsValid, not at construction, and ordering
' and equality both go through the base CompareTag. The whole class is left out of Silverlight
' builds.
#If Not SILVERLIGHT Then

Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Text.RegularExpressions

Imports RenleTro.GenericUtility.DBASE
Imports RenleTro.Kickstart
Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal.TDS

Imports RenleTro.GalaxyTRACK.AIM.MelleLio

Namespace RenleTro.GalaxyTRACK.AIM

    <CLSCompliant(False)>
    Partial Public Class AIMHook
        Inherits RenleTro.GalaxyTRACK.AIM.MelleLio.MelleLioTag
        Implements IComparable(Of AIMHook)
        Implements IEquatable(Of AIMHook)

#Region "RFID TAG  -  ENCODING"

        ''' <summary>
        ''' The constructor hands only the low byte of this PC value (DefaultPC And &amp;HFF) to the
        ''' base, and NumBits is the bit count given to both constructors.
        ''' </summary>
        Public Const DefaultPC As UShort = &H3107
        Public Const NumBits As Integer = 96

        Public Const EncodingScheme As String = "AIM-Hook"
        Public Const UriTagType As String = "aim-hook"
        Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:aim-hook:"

        Private Const UriRegexHeaderCode As String = "(4)"
        Private Const UriRegexSubHeaderCode As String = "(1)"
        Private Const UriRegexPlantCode As String = "([1-9]|1[0-5])"
        Private Const UriRegexPaintLine As String = "([1-9]|1[0-5])"
        ''' <summary>
        ''' Each alternative covers one band: 1-9, 10-99, 100-199, 200-239 and 240-248. So "249",
        ''' "0" and "017" all fail, and there are no leading zeros. The plant and paint line
        ''' patterns work the same way for 1-9 and 10-15.
        ''' </summary>
        Private Const UriRegexHookNumber As String = "([1-9]|[1-9][0-9]|1[0-9]{2}|2[0-3][0-9]|24[0-8])"

        Public Const UriRegexPatternTagBody As String = UriRegexHeaderCode & "\." & _
                                                        UriRegexSubHeaderCode & "\." & _
                                                        UriRegexPlantCode & "\." & _
                                                        UriRegexPaintLine & "\." & _
                                                        UriRegexHookNumber

        ''' <summary>
        ''' (?i) makes only the prefix case-insensitive, and (?-i) turns that off again for the
        ''' digits and dots. With ^ and $ the whole string must match, so
        ''' "URN:MELLELIO:TAG:AIM-HOOK:4.1.3.2.17" is accepted but a trailing ".5" is not.
        ''' </summary>
        Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"

        ''' <summary>
        ''' Same body without the urn prefix, for example "aim-hook:4.1.3.2.17".
        ''' </summary>
        Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"

        ' See: EPCglobal, GS1 General Specifications, Section 14
        '      for handling of PC field.

        ' HEADER: 4
        Public Const MinHeaderValue As Byte = 4
        ''' <summary>
        ''' Both bounds are 4, so IsValid accepts only a header of 4. The subheader bounds below
        ''' likewise allow only 1.
        ''' </summary>
        Public Const MaxHeaderValue As Byte = 4

        ' SUBHEADER: 1 (ISO/IEC 15459 compliant)
        Public Const MinSubHeaderValue As Byte = 1
        Public Const MaxSubHeaderValue As Byte = 1

        ' PLANT CODE: 1-15  (4-bit in AIM Spec. zero-based)
        Public Const MinPlantCode As Byte = 1
        Public Const MaxPlantCode As Byte = 15

        ' PAINT LINE: 1-15  (4-bit in AIM Spec. zero-based)
        Public Const MinPaintLine As Byte = 1
        Public Const MaxPaintLine As Byte = 15

        ' HOOK NUMBER: 1-248
        Public Const MinHookNumber As UShort = 1
        Public Const MaxHookNumber As UShort = 248

#End Region


#Region "INIT"

        ' Default Constructor:  Create a brand new Encoding
        Public Sub New(ByVal PlantCode As Byte, ByVal PaintLine As Byte, ByVal HookNumber As UShort)
            ' The base gets the bit count, the PC low byte, header 4 and subheader 1, and the
            ' three setters then write their fields. Values are not range-checked here; the
            ' Min/Max constants are applied only by IsValid.
            MyBase.New(AIMHook.NumBits, CByte(AIMHook.DefaultPC And &HFF), AIMHook.MinHeaderValue, AIMHook.MinSubHeaderValue)

            Me.PlantCode = PlantCode
            Me.PaintLine = PaintLine
            Me.HookNumber = HookNumber

            ' Assumes default values for everything else
        End Sub

        ' Internal Constructor:  Create a Tag from TagData
        Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            MyBase.New(AIMHook.NumBits, Gen2PC, EPCData)

            ' The header code is read from the tag data, and only 4 is accepted. The base
            ' constructor has already taken the data when this check runs.
            Dim HeaderCode As Byte = Me.HeaderCode
            If HeaderCode <> AIMHook.MinHeaderValue Then
                Throw New ArgumentException($"GEN2PC [{ Gen2PC }]: Header Code [ { HeaderCode } ] does not refer to a AIM-Hook Tag", NameOf(EPCData))
            End If
        End Sub

#End Region


#Region "PROPERTIES"

        ' LENGTH: 8 (0-255)
        Public Property HeaderCode As Byte
            Get
                ' Each property reads and writes a base field by its string name, so these names
                ' must match the field names the base layout defines. Getters narrow the stored
                ' UInt64 to the property's type, and setters widen without any range check.
                Return CByte(Me.GetFieldULong("HeaderCode"))
            End Get
            Set(ByVal Value As Byte)
                Me.SetFieldULong("HeaderCode", Value)
            End Set
        End Property

        ' LENGTH: 8 (0-255)
        Public Property SubHeaderCode As Byte
            Get
                Return CByte(Me.GetFieldULong("SubHeaderCode"))
            End Get
            Set(ByVal Value As Byte)
                Me.SetFieldULong("SubHeaderCode", Value)
            End Set
        End Property

        ' PLANT CODE: 1-15  (4-bit in AIM Spec. zero-based)
        Public Property PlantCode As Byte
            Get
                Return CByte(Me.GetFieldULong("PlantCode"))
            End Get
            Set(ByVal Value As Byte)
                Me.SetFieldULong("PlantCode", Value)
            End Set
        End Property

        ' PAINT LINE: 1-15  (4-bit in AIM Spec. zero-based)
        Public Property PaintLine As Byte
            Get
                Return CByte(Me.GetFieldULong("PaintLine"))
            End Get
            Set(ByVal Value As Byte)
                Me.SetFieldULong("PaintLine", Value)
            End Set
        End Property

        ' HOOK NUMBER: 1-248
        Public Property HookNumber As UShort
            Get
                Return CUShort(Me.GetFieldULong("HookNumber"))
            End Get
            Set(ByVal Value As UShort)
                Me.SetFieldULong("HookNumber", Value)
            End Set
        End Property

        ' RESERVED: 40
        Public Property Reserved As UInt64
            Get
                ' IsValid requires this field to be zero.
                Return Me.GetFieldULong("Reserved")
            End Get
            Set(ByVal Value As UInt64)
                Me.SetFieldULong("Reserved", Value)
            End Set
        End Property

#End Region


#Region "METHODS"

        Public Overrides Function GetEncodingString() As String
            ' Fields are joined with no separator, so 4.1.3.2.17 gives "413217".
            Return String.Format("{0}{1}{2}{3}{4}", Me.HeaderCode,
                                             Me.SubHeaderCode,
                                             Me.PlantCode,
                                             Me.PaintLine,
                                             Me.HookNumber)
        End Function

        ''' <summary>
        ''' Any argument that is not a MelleLioTag reaches Compare as Nothing.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer
            Return MelleLioTag.Compare(Me, TryCast(obj, MelleLioTag))
        End Function

        Public Function CompareTo(ByVal other As AIMHook) As Integer Implements IComparable(Of AIMHook).CompareTo
            Return MelleLioTag.Compare(Me, other)
        End Function

        Public Overloads Function Equals(ByVal other As AIMHook) As Boolean Implements IEquatable(Of AIMHook).Equals
            ' Equality means CompareTag returns 0, so it follows the same rules as ordering.
            Return (MelleLioTag.Compare(Me, other) = 0)
        End Function

        Public Shared Overloads Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
            ' Shared entry point that CompareTo and Equals above both use; it forwards to the base
            ' CompareTag.
            Return CompareTag(v1, v2)
        End Function

        Public Overloads Function IsValid() As Boolean

            ' All six checks run before they are combined. Reserved has the range 0..0, so any set
            ' reserved bit makes the tag invalid.
            Dim HeaderResult As Boolean = Me.IsFormatValid("HeaderCode", AIMHook.MinHeaderValue, AIMHook.MaxHeaderValue)

            Dim SubHeaderResult As Boolean = Me.IsFormatValid("SubHeaderCode", AIMHook.MinSubHeaderValue, AIMHook.MaxSubHeaderValue)

            Dim PlantCodeResult As Boolean = Me.IsFormatValid("PlantCode", AIMHook.MinPlantCode, AIMHook.MaxPlantCode)

            Dim PaintLineResult As Boolean = Me.IsFormatValid("PaintLine", AIMHook.MinPaintLine, AIMHook.MaxPaintLine)

            Dim HookNumberResult As Boolean = Me.IsFormatValid("HookNumber", AIMHook.MinHookNumber, AIMHook.MaxHookNumber)

            Dim ReservedResult As Boolean = Me.IsFormatValid("Reserved", 0, 0)


            Return (HeaderResult AndAlso
                    SubHeaderResult AndAlso
                    PlantCodeResult AndAlso
                    PaintLineResult AndAlso
                    HookNumberResult AndAlso
                    ReservedResult)
        End Function

#End Region


#Region "SHARED CONSTRUCTORS / PARSE METHODS"

        Public Shared Function TryConvertTagDataToAIMHook(ByVal Data() As UShort) As AIMHook
            If Data Is Nothing Then Return Nothing

            ' AIM Tag Data is only 96 bits, so there should only be 6 Words (16-bit)
            If Data.Length <> 6 Then Return Nothing

            ' Exctract the Gen2PC Value
            Dim Gen2PC As UShort = Data(0)
            ' Get a copy of the EPCData
            Dim EPCData() As UShort = ArrayEx.GetSubset(Of UInt16)(Data, 1, 5)

            ' Word 0 becomes the PC. The overload then checks the five remaining EPC words and
            ' creates the tag, so any array that is not six words long returns Nothing before
            ' reaching it.
            Return AIMHook.TryConvertTagDataToAIMHook(Gen2PC, EPCData)
        End Function

        Public Shared Function TryConvertTagDataToAIMHook(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As AIMHook
            If EPCData Is Nothing Then Return Nothing

            ' AIM EPC Data is only 80 bits, so there should only be 5 Words (16-bit)
            If EPCData.Length <> 5 Then Return Nothing

            ' TryCast yields Nothing when the data decodes to some other MelleLioTag subtype.
            Return TryCast(MelleLioTag.TryCreate(Gen2PC, EPCData), AIMHook)
        End Function

        Public Shared Function TryConvertRawURItoAIMHook(ByVal RawURI As String) As AIMHook
            If String.IsNullOrWhiteSpace(RawURI) Then Return Nothing

            ' The base parser may return some other MelleLioTag subtype, and TryCast turns that
            ' into Nothing. The hex converter below works the same way.
            Return TryCast(MelleLioTag.TryCreateFromURI(RawURI), AIMHook)
        End Function

        Public Shared Function TryConvertTagHexToAIMHook(ByVal HexString As String) As AIMHook
            If String.IsNullOrWhiteSpace(HexString) Then Return Nothing

            Return TryCast(MelleLioTag.TryCreate(HexString), AIMHook)
        End Function


        ''' <summary>
        ''' Unlike the AIMHook converters, this returns whatever EPCEncoding TryCreate yields, not
        ''' only AIM-Hook tags. The hex text is the PC digits followed by the EPC word digits.
        ''' </summary>
        Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
            Try
                ' Convert PC and EPC Data to Hex String
                Dim TagHex As String = Gen2PC.AsNumString() + ArrayEx.AsString(Of UShort)(EPCData)

                Dim TagEncoding As EPCEncoding = Nothing
                ' TagEncoding stays Nothing unless TryCreate assigns it through its ByRef
                ' argument. Any exception on the way is caught below and also gives Nothing.
                TryCreate(TagHex, TagEncoding)

                Return TagEncoding

            Catch
                Return Nothing
            End Try
        End Function

        Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
            Try
                ' Same pattern as the data overload, but the caller supplies the hex directly.
                Dim TagEncoding As EPCEncoding = Nothing
                TryCreate(TagHex, TagEncoding)

                Return TagEncoding

            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
            Try
                ' Same pattern for URI input, handed to the base URI parser.
                Dim TagEncoding As EPCEncoding = Nothing
                TryCreateFromURI(RawURI, TagEncoding)

                Return TagEncoding

            Catch ex As Exception
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' Input that lacks Kickstart.EpcPrefix gets Kickstart.MellelioPrefix put in front. The
        ''' result must still match the full pattern, or an ArgumentException is thrown. A null Uri
        ''' fails at Contains.
        ''' </summary>
        Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As AIMHook
            If Uri.Contains(Kickstart.EpcPrefix) = False Then
                Uri = String.Concat(Kickstart.MellelioPrefix, Uri)
            End If

            ' The full pattern is used, so after the prefixing above the complete urn prefix must
            ' be present.
            If Regex.Match(Uri, AIMHook.UriRegexPatternTag).Success Then
                ' "urn:mellelio:tag:aim-hook:4.1.3.2.17" splits on ':' into five parts, and part 4
                ' is "4.1.3.2.17"; the pattern above guarantees that shape before this runs.
                Dim UriParts() As String = Uri.Split(":"c)(4).Split("."c)

                ' The pattern limits these values to 4, 1, 1-15, 1-15 and 1-248, so none of the
                ' Parse calls can overflow Byte or UInt16.
                Dim HeaderCode As Byte = Byte.Parse(UriParts(0))
                Dim SubHeaderCode As Byte = Byte.Parse(UriParts(1))
                Dim PlantCode As Byte = Byte.Parse(UriParts(2))
                Dim PaintLine As Byte = Byte.Parse(UriParts(3))
                Dim HookNumber As UInt16 = UInt16.Parse(UriParts(4))

                Try
                    ' Header and subheader are parsed but not passed on. The pattern admits only 4
                    ' and 1, the same values the constructor writes through the base.
                    Return New AIMHook(PlantCode, PaintLine, HookNumber)
                Catch ex As Exception
                    Throw ex
                End Try

            Else
                ' ArgumentException takes the message first and the parameter name second. So the
                ' message here is "AIM-Hook" and the parameter name is the URI after prefixing.
                Throw New ArgumentException(AIMHook.EncodingScheme, Uri)
            End If
        End Function

        Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As AIMHook) As Boolean
            Try
                ' Any exception, including a null Str failing at Contains or a pattern mismatch,
                ' becomes False with Tag set to Nothing.
                Tag = AIMHook.ParseTagEncodingURI(Str)
                Return True
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function


        Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean

            ' Shifting a 16-bit value right by 11 leaves its top five bits (0-31), which fit in a
            ' Byte. Only 3 passes.
            Dim Length As Byte = CType((Gen2PC >> 11), Byte)
            If Length <> 3 Then Return False

            If AlertFlagExists(Gen2PC) = True Then Return False

            Dim HeaderCode As Byte = CType(((Gen2PC >> 10) And &H3F), Byte)
            If HeaderCode <> AIMHook.MinHeaderValue Then Return False

            ' Success
            Return True
        End Function

        ''' <summary>
        ''' These overrides give the base class this type's scheme name and URI tag type.
        ''' </summary>
        Protected Overrides ReadOnly Property _EncodingScheme As String
            Get
                Return AIMHook.EncodingScheme
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriTagType As String
            Get
                Return AIMHook.UriTagType
            End Get
        End Property

#End Region

    End Class


End Namespace

#End If
