' Abstract base for a family of non-EPC tags named by a URN, whose first 16-bit data word holds a
' header byte (high 8 bits) and a sub-header byte (low 8 bits). Each data-building constructor
' turns a bit count and AFI into a protocol control word, builds or accepts a word array, and
' hands both to InitMelleLioTag, which forwards to the non-EPC base initializer. Derived classes
' supply the type token that UriTagPrefix joins to the shared namespace prefix. The shared
' constructor validates the license before the type is first used.
#Region " Imports "
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.Functions

#End Region

Namespace RenleTro.GalaxyTrack.Midalor.MelleLio
<DebuggerDisplay("{ToString(),nq}")> _
<CLSCompliant(False)> _
<System.ComponentModel.LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))> _
Public MustInherit Class MelleLioTag
    Inherits RenleTro.RFID.EPCglobal.TDS.NonEPCTag

    ''' <summary>
    ''' Example: the prefix is urn:mellelio:tag:, and the full pattern matches
    ''' urn:mellelio:tag:abc-96:x1. The type is lowercase letters, a hyphen and digits, and the body
    ''' is at least one character.
    ''' </summary>
    Public Const UrnMelleLioNamespaceId As String = "mellelio"
    Public Const UriMelleLioTagTypePrefix As String = _
        "urn:" + MelleLioTag.UrnMelleLioNamespaceId + ":tag:"
    Public Const UriMelleLioTagTypeRegexPattern As String = "[a-z]+-[0-9]+"
    Public Const UriMelleLioTagBodyRegexPattern As String = ".+"

    ''' <summary>
    ''' The ^ and $ anchors make the regex match the whole string, so text before the prefix or
    ''' after the body fails.
    ''' </summary>
    Public Const UriMelleLioTagEncodingRegexPattern As String = _
        "^" + MelleLioTag.UriMelleLioTagTypePrefix + _
        MelleLioTag.UriMelleLioTagTypeRegexPattern + ":" + _
        MelleLioTag.UriMelleLioTagBodyRegexPattern + "$"

    ''' <summary>
    ''' Same match without the namespace prefix, so "abc-96:x1" matches on its own.
    ''' </summary>
    Public Const UriMelleLioTagEncodingRegexPatternTagShort As String = _
        "^" + MelleLioTag.UriMelleLioTagTypeRegexPattern + ":" + _
        MelleLioTag.UriMelleLioTagBodyRegexPattern + "$"

#Region " Properties "

    ''' <summary>
    ''' Derived classes return their type token, or Nothing when they have no URI form.
    ''' </summary>
    Protected MustOverride ReadOnly Property _UriTagType() As String

    Public ReadOnly Property Header() As Byte
        Get
            ' The tag must already hold at least one data word.
            If (mEPCData.Length < 1) Then
                Throw New Exception("Cannot access header of an uninitialized tag")
            End If
            ' Takes the high byte of the first word: a first word of &H3A07 gives a header of
            ' &H3A.
            Return CByte((mEPCData(0) >> 8) And &HFF)
        End Get
    End Property

    ''' <summary>
    '''   SubHeader of the tag
    ''' </summary>
    ''' <value>
    '''   SubHeader of the tag
    ''' </value>
    Public ReadOnly Property SubHeader() As Byte
        Get
            If (mEPCData.Length < 1) Then
                Throw New Exception("Cannot access header of an uninitialized tag")
            End If
            ' Takes the low byte of the first word: &H3A07 gives &H07.
            Return CByte(mEPCData(0) And &HFF)
        End Get
    End Property

    Public Overrides ReadOnly Property UriTagPrefix() As String
        Get
            Dim TagTypeFinal As String = _UriTagType
            ' Nothing from a derived class passes through, so callers get no prefix rather than a
            ' malformed one.
            If TagTypeFinal Is Nothing Then
                Return Nothing
            Else
                ' A token of "abc-96" gives "urn:mellelio:tag:abc-96:".
                Return MelleLioTag.UriMelleLioTagTypePrefix + TagTypeFinal + ":"
            End If
        End Get
    End Property

#End Region
#Region " Constructors / Destructors "

    ''' <summary>
    '''   Creates an uninitialized tag
    ''' </summary>
    ''' <remarks>
    '''   Use of this "uninitialized" constructor is *only* meant to
    '''   support deserialization. All other initialization *must* be 
    '''   performed by user code specifc to a derived class.
    ''' </remarks>
    Protected Sub New()
    End Sub

    Protected Sub New(ByVal NumBits As Integer, _
                      ByVal AFI As Byte)
        ' The protocol control word and the data array are both sized from the same NumBits, so
        ' their word counts agree.
        Dim Gen2PC As UShort = Functions.EncodeProtocolControl( _
            Functions.WordsForNumBits(NumBits), True, AFI)
        ' Uses the inherited array builder, which takes only a word count and writes no header
        ' bytes.
        Dim EPCData() As UShort = EPCEncoding.CreateEPCDataArray( _
            Functions.WordsForNumBits(NumBits))
        InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub

    Protected Sub New(ByVal NumBits As Integer, _
                      ByVal AFI As Byte, _
                      ByVal Header As Byte, _
                      ByVal SubHeader As Byte)
        Dim Gen2PC As UShort = Functions.EncodeProtocolControl( _
            Functions.WordsForNumBits(NumBits), True, AFI)
        ' Uses this class's builder, which writes the header and sub-header into the first word.
        Dim EPCData() As UShort = CreateEPCDataArray( _
            Functions.WordsForNumBits(NumBits), Header, SubHeader)
        InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub


    Protected Sub New(ByVal NumBits As Integer, _
                      ByVal AFI As Byte, _
                      ByVal EPCData() As UShort)
        Dim Gen2PC As UShort = Functions.EncodeProtocolControl( _
            Functions.WordsForNumBits(NumBits), True, AFI)
        InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub

    ''' <summary>
    ''' Takes a ready-made protocol control word, so the AFI and length it encodes are not
    ''' recomputed here.
    ''' </summary>
    Protected Sub New(ByVal NumBits As Integer, _
                      ByVal Gen2PC As UShort, _
                      ByVal EPCData() As UShort)
        InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub

    Shared Sub New()
        System.ComponentModel.LicenseManager.Validate(GetType(MelleLioTag))
    End Sub

#End Region
#Region " Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Initializes the tag data
    ''' </summary>
    ''' <remarks>
    '''   This overload does not check the header bytes.
    ''' </remarks>
    Protected Sub InitMelleLioTag(ByVal NumBits As Integer, _
                               ByVal Gen2PC As UShort, _
                               ByVal EPCData() As UShort)
        InitNonEPCTag(NumBits, Gen2PC, EPCData)
    End Sub

    Protected Sub InitMelleLioTag(ByVal NumBits As Integer, _
                               ByVal Gen2PC As UShort, _
                               ByVal EPCData() As UShort, _
                               ByVal ExpectedHeaderByte As Byte, _
                               ByVal ExpectedSubHeaderByte As Byte)
        ' Initialization happens before the header checks, so on a mismatch the tag is already
        ' loaded when the exception is thrown.
        InitMelleLioTag(NumBits, Gen2PC, EPCData)
        ' Checks the header in the array that was passed in, with the same byte split the Header
        ' property uses.
        Dim Header As Byte = CByte((EPCData(0) >> 8) And &HFF)
        If (Header <> ExpectedHeaderByte) Then
            Throw New ArgumentException( _
                String.Format( _
                    "Invalid header: {0:X2}, the expected value was {1:X2}", _
                    Header, _
                    ExpectedHeaderByte), _
                    "Gen2PC")
        End If
        Dim SubHeader As Byte = CByte(EPCData(0) And &HFF)
        If (SubHeader <> ExpectedSubHeaderByte) Then
            Throw New ArgumentException( _
                String.Format( _
                    "Invalid sub-header: {0:X2}, the expected value was {1:X2}", _
                    SubHeader, _
                    ExpectedSubHeaderByte), _
                    "Gen2PC")
        End If
    End Sub

    Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer, _
                                                 ByVal Header As Byte, _
                                                 ByVal SubHeader As Byte) As UShort()
        ' Every word after the first stays zero. NumWords must be at least 1, otherwise index 0
        ' does not exist and the next assignment throws.
        Dim Result As UShort() = New UShort(NumWords - 1) {}
        ' Places the header in the high byte and ORs in the sub-header: &H3A and &H07 give &H3A07.
        Result(0) = (CType(Header, UInt16) << 8) Or _
                    CType(SubHeader, UInt16)
        Return Result
    End Function

#End Region

End Class
End Namespace
