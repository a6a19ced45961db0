Imports System.Diagnostics
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility

#If NETFX_NUMERICS Then
Imports System.Numerics
#Else
Imports RenleTro.Utility.NetFx
#End If

Namespace RenleTro.GalaxyTRACK.AIM.MelleLio
''' <include file="Docs.xml" path="Docs/doc[@name='MelleLioTag']/type/*" />
<DebuggerDisplay("{ToString(),nq}")> _
<CLSCompliant(False)> _
Public MustInherit Class MelleLioTag
    Inherits NonEPCTag

#Region "   Uri Codec   "
    ' urn:mellelio:tag:usdot-1234-5678:c8p4m3875e089e743ba8

    ' patterns for regular expressions

    ''' <summary>
    ''' The Urn ID string for this EPCTag type
    ''' </summary>
    Public Const UrnMelleLioNamespaceId As String = "mellelio"

    ''' <summary>
    ''' The URI prefix for MelleLioTags
    ''' </summary>
    Public Const UriMelleLioTagTypePrefix As String = "urn:mellelio:tag:"

    ''' <summary>
    ''' The regular expression pattern for a MelleLio Tag-type component
    ''' </summary>
    Public Const UriMelleLioTagTypeRegexPattern As String = "[a-z]+-[0-9]+"

    ''' <summary>
    ''' The regular expression pattern for a MelleLio Tag Body component
    ''' </summary>
    Public Const UriMelleLioTagBodyRegexPattern As String = ".+"

    ''' <summary>
    ''' The regular expression pattern for a full MelleLio Tag URI
    ''' </summary>
    Public Const UriMelleLioTagEncodingRegexPattern As String = _
        "^" & UriMelleLioTagTypePrefix & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"

    ''' <summary>
    ''' Same as the full pattern without the "urn:mellelio:tag:" prefix, so it matches the short
    ''' "type:body" form.
    ''' </summary>
    Public Const UriMelleLioTagEncodingRegexPatternTagShort As String = _
        "^" & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"

    ''' <summary>
    ''' The tag-type component of the URI for this tag class
    ''' </summary>
    Protected MustOverride ReadOnly Property _UriTagType() As String

#End Region ' Uri Codec

#Region "   Constructors   "

    ''' <summary>
    ''' Leaves the EPC data unset, so Header and SubHeader cannot be read until an InitMelleLioTag
    ''' or InitEpcTag call fills it.
    ''' </summary>
    Protected Sub New()
        ' For deserialization
    End Sub

    ''' <param name="NumBits">The number of bits in the raw memory representation of the Tag (including CRC)</param>
    ''' <param name="AFI">The AFI byte</param>
    Protected Sub New(ByVal NumBits As Int32, ByVal AFI As Byte)
        ' The PC word is built from the bit count and AFI. The array is sized NumBits \ UInt16Bits
        ' words, so NumBits should be a whole number of words or the remainder bits are dropped.
        Dim pc As UInt16 = GenerateGen2PC(NumBits, False, AFI)
        Dim epcData() As UInt16 = CreateEPCDataArray(NumBits \ UInt16Bits)
        InitEpcTag(NumBits, pc, epcData)
    End Sub

    ''' <param name="NumBits">The number of bits in the raw memory representation of the Tag (including CRC)</param>
    ''' <param name="AFI">The AFI byte</param>
    Protected Sub New(ByVal NumBits As Int32, ByVal AFI As Byte, ByVal Header As Byte, ByVal SubHeader As Byte)
        Dim pc As UInt16 = GenerateGen2PC(NumBits, False, AFI)
        ' The header and subheader are packed into the new array before it reaches InitEpcTag.
        Dim epcData() As UInt16 = CreateEPCDataArray(NumBits \ UInt16Bits, Header, SubHeader)
        InitEpcTag(NumBits, pc, epcData)
    End Sub

    ''' <param name="NumBits">The number of bits in the raw memory representation of the Tag (including CRC)</param>
    ''' <param name="AFI">The AFI byte</param>
    Protected Sub New(ByVal NumBits As Int32, ByVal AFI As Byte, ByVal EPCData() As UInt16)
        ' The caller's array is passed on as given. Only the PC word is derived here.
        Dim pc As UInt16 = GenerateGen2PC(NumBits, False, AFI)
        InitEpcTag(NumBits, pc, EPCData)
    End Sub

    ''' <param name="NumBits">The number of bits in the raw memory representation of the Tag (including CRC)</param>
    Protected Sub New(ByVal NumBits As Int32, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        ' The caller supplies both PC and data, so nothing is derived or checked here.
        InitEpcTag(NumBits, Gen2PC, EPCData)
    End Sub
#End Region ' Constructors

#Region "   Public properties    "

    Public ReadOnly Property Header() As Byte
        Get
            ' Reading either header byte needs at least 8 words. A shorter or unset array means
            ' the tag was never initialized.
            If (mEPCData.Length < 8) Then
                Throw New InvalidOperationException(E_EpcNotInitialized)
            Else
                ' The header is the high byte of word 4.
                Return CByte(mEPCData(4) >> 8)
            End If
        End Get
    End Property

    Public ReadOnly Property SubHeader() As Byte
        Get
            If (mEPCData.Length < 8) Then
                Throw New InvalidOperationException(E_EpcNotInitialized)
            Else
                ' The subheader is the low byte of word 4, below the header.
                Return CByte(mEPCData(4) And &HFFUS)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property UriTagPrefix() As String
        Get
            ' Each subclass supplies its own type. For a type of "usdot-1234" this returns
            ' "urn:mellelio:tag:usdot-1234:".
            Dim tagType As String = _UriTagType
            If (tagType IsNot Nothing) Then
                Return String.Concat(UriMelleLioTagTypePrefix, tagType, ":")
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region ' Public properties

#Region "   Protected methods   "

    ''' <summary>
    ''' This overload does no header check. Use the overload with expected bytes when the data must
    ''' match a tag layout.
    ''' </summary>
    Protected Sub InitMelleLioTag(ByVal NumBits As Int32, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        Me.InitEpcTag(NumBits, Gen2PC, EPCData)
    End Sub

    ''' <summary>
    ''' The base state is assigned before the header bytes are compared, so a mismatch throws with
    ''' the fields already set.
    ''' </summary>
    Protected Sub InitMelleLioTag(ByVal NumBits As Int32, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, _
                               ByVal ExpectedHeaderByte As Byte, ByVal ExpectedSubHeaderByte As Byte)
        ' Assign instance variables
        MyBase.InitEpcTag(NumBits, Gen2PC, EPCData)

        ' Validate header bytes
        Dim hdr As Byte = CByte(EPCData(4) >> 8)
        ' ThrowException builds the exception and this line throws it, so the subheader is never
        ' checked after a header mismatch.
        If (hdr <> ExpectedHeaderByte) Then _
            Throw ThrowException("Array Contents", "EPCData", "Unexpected Header Byte value: {0}, expected {1}", hdr, ExpectedHeaderByte)
        Dim subHdr As Byte = EPCData(4) And &HFFUS
        If (subHdr <> ExpectedSubHeaderByte) Then _
            Throw ThrowException("Array Contents", "EPCData", "Unexpected SubHeader Byte value: {0}, expected {1}", subHdr, ExpectedSubHeaderByte)
    End Sub

    ''' <summary>
    ''' Returns NumWords minus 4 elements. For example, NumWords 8 gives an array with bounds 0 to
    ''' 3.
    ''' </summary>
    Protected Shared Function CreateEPCDataArray(ByVal NumWords As Int32, _
                                                 ByVal Header As Byte, ByVal SubHeader As Byte) As UInt16()
        ' Never call MyBase.InitEpcTag() from this constructor because the
        ' subclasses need to get needed values from EPCData BEFORE the array
        ' is passed to MyBase.InitEpcTag()
        Dim epcData(NumWords - 4 - 1) As UInt16
        ' The header goes in the high byte and the subheader in the low byte of word 0. For
        ' example, &H12 and &H34 give &H1234.
        epcData(0) = CUShort(CUInt(CUShort(Header) << 8) Or SubHeader)
        Return epcData
    End Function

#End Region ' Protected methods

End Class
End Namespace
