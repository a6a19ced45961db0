' Stand-in for the maker's EPC tag library RenleTro.RFID.EPCglobal.TDS, which can't be had.
' Only the members that MelleLioTag, MIDALOR96, MIDALOR96A, their factories and TagObservation call or
' override, worked out from those callers and from the public EPC Gen2 air interface and EPCglobal Tag
' Data Standard (protocol-control word, EPC raw URI).
Imports System.Text.RegularExpressions

Namespace RenleTro.RFID.EPCglobal.TDS

    ''' <summary>
    ''' The Gen2 protocol-control (PC) word: bits 15-11 EPC length in words, bit 10 UMI, bit 9 XPC,
    ''' bit 8 NSI toggle, bits 7-0 the AFI when the toggle is 1.
    ''' </summary>
    Public Module Functions
        Public Function EncodeProtocolControl(ByVal NumWords As Integer, ByVal NSIToggle As Boolean, ByVal AFI As Byte) As UShort
            If NumWords < 0 OrElse NumWords > 31 Then Throw New ArgumentOutOfRangeException("NumWords", NumWords, "0 to 31")
            Return CUShort((NumWords << 11) Or If(NSIToggle, &H100, 0) Or AFI)
        End Function

        Public Function WordsForNumBits(ByVal NumBits As Integer) As Integer
            Return (NumBits + 15) \ 16
        End Function

        Public Function GetNumWordsFromPC(ByVal PC As UShort) As Integer
            Return (PC >> 11) And &H1F
        End Function

        Public Function GetNSIToggleBitFromPC(ByVal PC As UShort) As Boolean
            Return (PC And &H100) <> 0
        End Function

        Public Function GetAFIFromPC(ByVal PC As UShort) As Byte
            Return CByte(PC And &HFF)
        End Function

        ''' <summary>Hex digits, four to a word ("3408" gives &amp;H3408).</summary>
        Friend Function HexToWords(ByVal Hex As String) As UShort()
            Dim Words(Hex.Length \ 4 - 1) As UShort
            For i As Integer = 0 To Words.Length - 1
                Words(i) = Convert.ToUInt16(Hex.Substring(i * 4, 4), 16)
            Next
            Return Words
        End Function
    End Module

    Public Class EPCFieldOutOfRangeException
        Inherits ArgumentOutOfRangeException
        Public Sub New(ByVal EncodingScheme As String, ByVal FieldName As String, ByVal Value As Object, ByVal MinValue As Object, ByVal MaxValue As Object)
            MyBase.New(FieldName, Value, String.Format("{0}: {1} must be from {2} to {3}.", EncodingScheme, FieldName, MinValue, MaxValue))
        End Sub
    End Class

    Public Class EPCFieldInvalidException
        Inherits FormatException
        Public Sub New(ByVal EncodingScheme As String, ByVal FieldName As String, ByVal Value As Object, Optional ByVal Reason As String = Nothing)
            MyBase.New(String.Format("{0}: invalid {1} '{2}'. {3}", EncodingScheme, FieldName, Value, Reason))
        End Sub
    End Class

    Public Class EPCUriInvalidException
        Inherits FormatException
        Public Sub New(ByVal EncodingScheme As String, ByVal Uri As String)
            MyBase.New(String.Format("'{1}' is not a valid {0} URI.", EncodingScheme, Uri))
        End Sub
    End Class

    ''' <summary>
    ''' The PC word and EPC words of a tag. Field bits are numbered as in the tag data standard: bit
    ''' NumBits-1 is the first (top) bit of word 0, bit 0 the last bit of the EPC.
    ''' </summary>
    Public MustInherit Class EPCMemory
        Protected mProtocolControl As UShort
        Protected mEPCData As UShort() = New UShort() {}
        Protected mNumBits As Integer

        Public ReadOnly Property AFI() As Byte
            Get
                Return GetAFIFromPC(mProtocolControl)
            End Get
        End Property

        Protected MustOverride ReadOnly Property _EncodingScheme() As String
        Public MustOverride ReadOnly Property UriTagPrefix() As String
        Public MustOverride Function GetEncodingString() As String

        Protected ReadOnly Property TotalBits() As Integer
            Get
                Return If(mNumBits > 0, mNumBits, mEPCData.Length * 16)
            End Get
        End Property

        Private Sub CheckBits(ByVal FieldName As String, ByVal MSB As Integer, ByVal LSB As Integer)
            If LSB < 0 OrElse MSB < LSB OrElse MSB >= TotalBits Then
                Throw New ArgumentOutOfRangeException(FieldName, String.Format("Bits {0} to {1} are not within the {2}-bit EPC.", MSB, LSB, TotalBits))
            End If
        End Sub

        ' Up to 64 bits, MSB first.
        Private Function ReadBits(ByVal MSB As Integer, ByVal LSB As Integer) As ULong
            Dim Value As ULong = 0
            For n As Integer = MSB To LSB Step -1
                Dim Offset As Integer = TotalBits - 1 - n
                Value = (Value << 1) Or CULng((mEPCData(Offset \ 16) >> (15 - Offset Mod 16)) And 1)
            Next
            Return Value
        End Function

        Private Sub WriteBits(ByVal MSB As Integer, ByVal LSB As Integer, ByVal Value As ULong)
            For n As Integer = LSB To MSB
                Dim Offset As Integer = TotalBits - 1 - n
                Dim Mask As UShort = CUShort(1 << (15 - Offset Mod 16))
                If (Value And 1UL) <> 0 Then
                    mEPCData(Offset \ 16) = mEPCData(Offset \ 16) Or Mask
                Else
                    mEPCData(Offset \ 16) = mEPCData(Offset \ 16) And Not Mask
                End If
                Value >>= 1
            Next
        End Sub

        Protected Function GetEPCField(ByVal FieldName As String, ByVal MSB As Integer, ByVal LSB As Integer) As ULong
            CheckBits(FieldName, MSB, LSB)
            If MSB - LSB >= 64 Then Throw New ArgumentOutOfRangeException(FieldName, "A numeric field holds at most 64 bits.")
            Return ReadBits(MSB, LSB)
        End Function

        Protected Function GetEPCField(ByVal FieldName As String, ByVal MSB As Integer, ByVal LSB As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong) As ULong
            Dim Value As ULong = GetEPCField(FieldName, MSB, LSB)
            If Value < MinValue OrElse Value > MaxValue Then
                Throw New EPCFieldOutOfRangeException(_EncodingScheme, FieldName, Value, MinValue, MaxValue)
            End If
            Return Value
        End Function

        Protected Function IsEPCFieldInRange(ByVal FieldName As String, ByVal MSB As Integer, ByVal LSB As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong) As Boolean
            Dim Value As ULong = GetEPCField(FieldName, MSB, LSB)
            Return Value >= MinValue AndAlso Value <= MaxValue
        End Function

        Protected Sub SetEPCField(ByVal FieldName As String, ByVal MSB As Integer, ByVal LSB As Integer, ByVal MinValue As ULong, ByVal MaxValue As ULong, ByVal Value As ULong)
            CheckBits(FieldName, MSB, LSB)
            Dim FieldMax As ULong = If(MSB - LSB >= 63, ULong.MaxValue, (1UL << (MSB - LSB + 1)) - 1UL)
            If Value < MinValue OrElse Value > MaxValue OrElse Value > FieldMax Then
                Throw New EPCFieldOutOfRangeException(_EncodingScheme, FieldName, Value, MinValue, Math.Min(MaxValue, FieldMax))
            End If
            WriteBits(MSB, LSB, Value)
        End Sub

        ''' <summary>
        ''' The field cut into characters of BitsPerChar bits from its top bit down; a last, shorter
        ''' piece holds the remaining bits.
        ''' </summary>
        Protected Function GetEPCField(ByVal FieldName As String, ByVal MSB As Integer, ByVal LSB As Integer, ByVal BitsPerChar As Integer) As Byte()
            CheckBits(FieldName, MSB, LSB)
            If BitsPerChar < 1 OrElse BitsPerChar > 8 Then Throw New ArgumentOutOfRangeException("BitsPerChar", BitsPerChar, "1 to 8")
            Dim Result((MSB - LSB) \ BitsPerChar) As Byte
            For i As Integer = 0 To Result.Length - 1
                Dim Top As Integer = MSB - i * BitsPerChar
                Result(i) = CByte(ReadBits(Top, Math.Max(Top - BitsPerChar + 1, LSB)))
            Next
            Return Result
        End Function

        Protected Function GetEPCField(ByVal FieldName As String, ByVal MSB As Integer, ByVal LSB As Integer, ByVal BitsPerChar As Integer, ByVal Decoder As Func(Of Byte(), String)) As String
            Return Decoder(GetEPCField(FieldName, MSB, LSB, BitsPerChar))
        End Function

        ''' <summary>
        ''' Characters fill the field from its top bit; places after the last character are zero.
        ''' </summary>
        Protected Sub SetEPCField(ByVal FieldName As String, ByVal MSB As Integer, ByVal LSB As Integer, ByVal BitsPerChar As Integer, ByVal Encoder As Func(Of String, Byte()), ByVal Value As String)
            CheckBits(FieldName, MSB, LSB)
            If BitsPerChar < 1 OrElse BitsPerChar > 8 Then Throw New ArgumentOutOfRangeException("BitsPerChar", BitsPerChar, "1 to 8")
            Dim Chars As Byte() = Encoder(Value)
            Dim NumChars As Integer = (MSB - LSB) \ BitsPerChar + 1
            If Chars.Length > NumChars Then
                Throw New EPCFieldOutOfRangeException(_EncodingScheme, FieldName, Value, 0, NumChars)
            End If
            For i As Integer = 0 To NumChars - 1
                Dim Top As Integer = MSB - i * BitsPerChar
                Dim Bottom As Integer = Math.Max(Top - BitsPerChar + 1, LSB)
                Dim Ch As ULong = If(i < Chars.Length, Chars(i), 0UL)
                If Ch >= (1UL << (Top - Bottom + 1)) Then
                    Throw New EPCFieldInvalidException(_EncodingScheme, FieldName, Value, String.Format("Character {0} does not fit in {1} bits.", i, Top - Bottom + 1))
                End If
                WriteBits(Top, Bottom, Ch)
            Next
        End Sub

        ''' <summary>Orders by the EPC words, then by their count, then by the PC word; Nothing comes first.</summary>
        Public Shared Function Compare(ByVal v1 As EPCMemory, ByVal v2 As EPCMemory) As Integer
            If v1 Is v2 Then Return 0
            If v1 Is Nothing Then Return -1
            If v2 Is Nothing Then Return 1
            For i As Integer = 0 To Math.Min(v1.mEPCData.Length, v2.mEPCData.Length) - 1
                If v1.mEPCData(i) <> v2.mEPCData(i) Then Return v1.mEPCData(i).CompareTo(v2.mEPCData(i))
            Next
            If v1.mEPCData.Length <> v2.mEPCData.Length Then Return v1.mEPCData.Length.CompareTo(v2.mEPCData.Length)
            Return v1.mProtocolControl.CompareTo(v2.mProtocolControl)
        End Function
    End Class

    Public MustInherit Class EPCEncoding
        Inherits EPCMemory

        Public Shared Function CreateEPCDataArray(ByVal NumWords As Integer) As UShort()
            Return New UShort(NumWords - 1) {}
        End Function

        ''' <summary>The PC word, a comma, then the EPC words, e.g. "3408,00000041420000002A"; TryParseHex reads it back.</summary>
        Public Function GetHexStringFull() As String
            Return mProtocolControl.ToString("X4") & "," & String.Concat(Array.ConvertAll(mEPCData, Function(w) w.ToString("X4")))
        End Function

        ''' <summary>
        ''' The tag URI (UriTagPrefix and the encoding string); without a prefix, the EPC raw URI of
        ''' the tag data standard: urn:epc:raw:Length.xAFI.xHex (toggle 1) or urn:epc:raw:Length.xHex.
        ''' </summary>
        Public Function GetTagUriString() As String
            Dim Prefix As String = UriTagPrefix
            If Prefix IsNot Nothing Then Return Prefix & GetEncodingString()
            Dim Hex As String = String.Concat(Array.ConvertAll(mEPCData, Function(w) w.ToString("X4")))
            Hex = Hex.Substring(0, Math.Min(Hex.Length, (TotalBits + 3) \ 4))
            Return "urn:epc:raw:" & TotalBits & If(GetNSIToggleBitFromPC(mProtocolControl), ".x" & AFI.ToString("X2"), "") & ".x" & Hex
        End Function

        Public Overrides Function ToString() As String
            Return GetTagUriString()
        End Function
    End Class

    ''' <summary>A tag whose PC word has the NSI toggle set, so its bits 7-0 are an AFI.</summary>
    Public MustInherit Class NonEPCTag
        Inherits EPCEncoding

        Protected Sub InitNonEPCTag(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData As UShort())
            If EPCData Is Nothing OrElse EPCData.Length <> WordsForNumBits(NumBits) Then
                Throw New ArgumentException(String.Format("{0} bits take {1} EPC words.", NumBits, WordsForNumBits(NumBits)), "EPCData")
            End If
            mNumBits = NumBits
            mProtocolControl = Gen2PC
            mEPCData = EPCData
        End Sub
    End Class

    ''' <summary>Makes tags of one kind; registered with NonEPCTagFactory.</summary>
    Public MustInherit Class NonEPCTagSubFactory
        Public MustOverride Function IsValidAFI(ByVal AFI As Byte) As Boolean
        Public MustOverride Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        Public MustOverride Function Create(ByVal Gen2PC As UShort, ByVal EPCData As UShort()) As NonEPCTag
        Public MustOverride Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData As UShort()) As NonEPCTag
        Public MustOverride Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
    End Class

    Public NotInheritable Class NonEPCTagFactory
        Private Shared ReadOnly mSubFactories As New List(Of NonEPCTagSubFactory)

        Private Sub New()
        End Sub

        Public Shared Sub Register(ByVal SubFactory As NonEPCTagSubFactory)
            If SubFactory Is Nothing Then Throw New ArgumentNullException("SubFactory")
            SyncLock mSubFactories
                If Not mSubFactories.Contains(SubFactory) Then mSubFactories.Add(SubFactory)
            End SyncLock
        End Sub

        Private Shared Function SubFactories() As NonEPCTagSubFactory()
            SyncLock mSubFactories
                Return mSubFactories.ToArray()
            End SyncLock
        End Function

        ''' <summary>
        ''' Hands the data to each sub-factory (in order of registration) that accepts its AFI; the
        ''' first tag made wins. NumBits below 0: not given.
        ''' </summary>
        Friend Shared Function TryCreate(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData As UShort()) As NonEPCTag
            If Not GetNSIToggleBitFromPC(Gen2PC) Then Return Nothing
            For Each SubFactory As NonEPCTagSubFactory In SubFactories()
                If SubFactory.IsValidAFI(GetAFIFromPC(Gen2PC)) Then
                    Try
                        Dim Tag As NonEPCTag = If(NumBits < 0, SubFactory.Create(Gen2PC, EPCData), SubFactory.Create(NumBits, Gen2PC, EPCData))
                        If Tag IsNot Nothing Then Return Tag
                    Catch ex As Exception
                        ' Not this kind of tag; try the next sub-factory.
                    End Try
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>Hands the URI to each sub-factory that takes it as its tag encoding.</summary>
        Friend Shared Function TryParseUri(ByVal Uri As String) As NonEPCTag
            For Each SubFactory As NonEPCTagSubFactory In SubFactories()
                If SubFactory.IsValidTagEncoding(Uri) Then
                    Try
                        Dim Tag As NonEPCTag = SubFactory.ParseTagEncodingUri(Uri)
                        If Tag IsNot Nothing Then Return Tag
                    Catch ex As Exception
                        ' Not this kind of tag; try the next sub-factory.
                    End Try
                End If
            Next
            Return Nothing
        End Function
    End Class

    Public NotInheritable Class EPCEncodingFactory
        Private Const RawUriPattern As String = "^urn:epc:raw:([0-9]{1,4})(\.x[0-9A-F]{2})?\.x([0-9A-F]*)$"

        Private Sub New()
        End Sub

        ''' <summary>A raw URI, a tag URI of a registered sub-factory, or hex data (see TryParseHex).</summary>
        Public Shared Function TryParse(ByVal Str As String, ByRef Result As EPCEncoding) As Boolean
            Result = Nothing
            If String.IsNullOrEmpty(Str) Then Return False
            If Str.StartsWith("urn:epc:raw:", StringComparison.OrdinalIgnoreCase) Then Return TryParseRawUri(Str, Result)
            Result = NonEPCTagFactory.TryParseUri(Str)
            If Result IsNot Nothing Then Return True
            Return TryParseHex(Str, Result)
        End Function

        ''' <summary>
        ''' Hex words: the PC word, then as many EPC words as it declares. Blanks, commas, colons,
        ''' semicolons, dots and hyphens between digits are ignored.
        ''' </summary>
        Public Shared Function TryParseHex(ByVal Hex As String, ByRef Result As EPCEncoding) As Boolean
            Result = Nothing
            If Hex Is Nothing Then Return False
            Dim Digits As String = Regex.Replace(Hex, "[\s,;:.\-]", "")
            If Digits.Length < 8 OrElse Digits.Length Mod 4 <> 0 OrElse Not Regex.IsMatch(Digits, "^[0-9A-Fa-f]+$") Then Return False
            Dim Words As UShort() = HexToWords(Digits)
            Dim EPCData(Words.Length - 2) As UShort
            Array.Copy(Words, 1, EPCData, 0, EPCData.Length)
            If GetNumWordsFromPC(Words(0)) <> EPCData.Length Then Return False
            Result = NonEPCTagFactory.TryCreate(-1, Words(0), EPCData)
            Return Result IsNot Nothing
        End Function

        ''' <summary>
        ''' The EPC raw URI with an AFI, urn:epc:raw:Length.xAFI.xHex: the hex is left-aligned in
        ''' the words that Length takes. Raw URIs without an AFI are EPC tags, which no sub-factory makes.
        ''' </summary>
        Public Shared Function TryParseRawUri(ByVal Uri As String, ByRef Result As EPCEncoding) As Boolean
            Result = Nothing
            If Uri Is Nothing Then Return False
            Dim M As Match = Regex.Match(Uri, RawUriPattern, RegexOptions.IgnoreCase)
            If Not M.Success OrElse Not M.Groups(2).Success Then Return False
            Dim NumBits As Integer = Integer.Parse(M.Groups(1).Value)
            Dim NumWords As Integer = WordsForNumBits(NumBits)
            Dim Hex As String = M.Groups(3).Value
            If NumBits < 1 OrElse NumWords > 31 OrElse Hex.Length > NumWords * 4 Then Return False
            Dim AFI As Byte = Convert.ToByte(M.Groups(2).Value.Substring(2), 16)
            Result = NonEPCTagFactory.TryCreate(NumBits, EncodeProtocolControl(NumWords, True, AFI), HexToWords(Hex.PadRight(NumWords * 4, "0"c)))
            Return Result IsNot Nothing
        End Function
    End Class

End Namespace
