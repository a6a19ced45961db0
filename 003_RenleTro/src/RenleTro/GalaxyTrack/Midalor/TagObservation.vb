#Region " Imports "

Imports RenleTro.RFID.EPCglobal.TDS.EPCEncoding
Imports RenleTro.RFID.EPCglobal.TDS

Imports System.Xml.Serialization
Imports System.Runtime.Serialization

Imports System.Text
#End Region

Namespace RenleTro.GalaxyTrack.Midalor
    ''' <summary>
    '''   Represents a tag observation at the Midalor station
    ''' </summary>
    ''' <remarks>
    '''   Only part of the EPC information is represented here. The tag
    '''   observation itself contains no bitwise information.
    ''' </remarks>
    <Serializable()> _
    <DataContract(Namespace:="urn:RenleTro/GalaxyTrack/Midalor")> _
    <DebuggerDisplay("{ToString(),nq}")> _
    <CLSCompliant(False)> _
    <System.ComponentModel.LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))> _
Public Class TagObservation
#Region " Properties "

        ''' <summary>
        '''   Empty constructor
        ''' </summary>
        Public Sub New()

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''   Creates and initializes a new instance of a tag observation
        ''' </summary>
        ''' <param name="Timestamp">Time of tag observation</param>
        ''' <param name="EPCData">EPC Tag data string</param>
        ''' <param name="StationName">Name of station reporting the tag observation</param>
        ''' <param name="ReaderId">Id of the reader reporting the tag observation</param>
        ''' <param name="Antenna">
        '''   Number of Antenna used to report the tag observation
        ''' </param>
        ''' <param name="ObsType">Observation type</param>
        ''' <param name="OrderNumber">Order Number</param>
        ''' <param name="LotNumber">Lot Number</param>
        ''' <param name="CustomerNumber">Customer number</param>
        Public Sub New(ByVal Timestamp As DateTime, _
                       ByVal EPCData As String, _
                       ByVal StationName As String, _
                       ByVal ReaderId As Integer, _
                       ByVal Antenna As Integer, _
                       ByVal ObsType As TagObservation.ObservationType, _
                       ByVal OrderNumber As String, _
                       ByVal LotNumber As String, _
                       ByVal CustomerNumber As String)
            ' Assigning through the EPCData property parses the text, so TagId is filled when the
            ' text is a valid EPC encoding and the raw text is kept otherwise.
            Me.Timestamp = Timestamp
            Me.EPCData = EPCData
            Me.StationName = StationName
            Me.ReaderId = ReaderId
            Me.Antenna = Antenna
            Me.ObsType = ObsType
            Me.OrderNumber = OrderNumber
            Me.LotNumber = LotNumber
            Me.CustomerNumber = CustomerNumber
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''   Creates and initializes a new instance of a tag observation
        ''' </summary>
        ''' <param name="Timestamp">Time of tag observation</param>
        ''' <param name="TagId">EPCglobal tag</param>
        ''' <param name="StationName">Name of station reporting the tag observation</param>
        ''' <param name="ReaderId">Id of the reader reporting the tag observation</param>
        ''' <param name="Antenna">
        '''   Number of Antenna used to report the tag observation
        ''' </param>
        ''' <param name="ObsType">Observation type</param>
        ''' <param name="OrderNumber">Order Number</param>
        ''' <param name="LotNumber">Lot Number</param>
        ''' <param name="CustomerNumber">Customer number</param>
        Public Sub New(ByVal Timestamp As DateTime, _
                       ByVal TagId As RenleTro.RFID.EPCglobal.TDS.EPCEncoding, _
                       ByVal StationName As String, _
                       ByVal ReaderId As Integer, _
                       ByVal Antenna As Integer, _
                       ByVal ObsType As TagObservation.ObservationType, _
                       ByVal OrderNumber As String, _
                       ByVal LotNumber As String, _
                       ByVal CustomerNumber As String)
            ' Assigning through the TagId property also sets mEPCData to the tag's full hex
            ' string, so the two fields agree from the start.
            Me.Timestamp = Timestamp
            Me.TagId = TagId
            Me.StationName = StationName
            Me.ReaderId = ReaderId
            Me.Antenna = Antenna
            Me.ObsType = ObsType
            Me.OrderNumber = OrderNumber
            Me.LotNumber = LotNumber
            Me.CustomerNumber = CustomerNumber
        End Sub


        ''' <summary>
        '''   Tag Id (database identifier will be ignored -- internal use
        '''   only)
        ''' </summary>
        <XmlIgnore()> _
        Public RecordId As Long

        ''' <summary>
        '''   Timestamps for tag observations are always UTC (coordinated universal time)
        ''' </summary>
        ''' <remarks>
        '''   This is intended for use for sorting tag observations received in
        '''   mass quantities. For such sorting, Timestamp is always UTC.  
        ''' </remarks>
        <DataMember(IsRequired:=True, Order:=0)> _
        Public Timestamp As DateTime

        ''' <summary>
        '''   EPC Tag Data 
        ''' </summary>
        ''' <remarks>
        '''   If the EPC data cannot be parsed, TagId is Nothing and the
        '''   raw data is kept.
        ''' </remarks>
        <DataMember(IsRequired:=True, Order:=1)> _
        Public Property EPCData() As String
            Get
                ' Holds the parsed tag's full hex string when parsing succeeded, or the text
                ' exactly as given when it did not.
                Return mEPCData
            End Get
            Set(ByVal value As String)
                ' Nothing clears both fields, so TagAsString then returns Nothing.
                If (value Is Nothing) Then
                    mEPCData = Nothing
                    mTagId = Nothing
                Else
                    ' Clearing through the TagId setter clears mEPCData as well, so nothing from
                    ' the previous tag survives a new assignment.
                    TagId = Nothing
                    ' TagId is a property passed to TryParse, so any value handed back is written
                    ' through the TagId setter after the call, replacing mEPCData with the parsed
                    ' tag's hex string. The raw text is therefore kept only after the call
                    ' returns, and only on failure.
                    If Not EPCEncodingFactory.TryParse(value, TagId) Then
                        mEPCData = value
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Invariant: when mTagId is set, this equals mTagId.GetHexStringFull(); when mTagId is
        ''' Nothing, this is unparsed text or Nothing.
        ''' </summary>
        Protected mEPCData As String

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''   Parsed tag information
        ''' </summary>
        ''' <value>
        '''   Parsed EPC encoding of the tag.
        ''' </value>
        ''' -----------------------------------------------------------------------------
        <XmlIgnore()> _
        Public Property TagId() As RenleTro.RFID.EPCglobal.TDS.EPCEncoding
            Get
                Return mTagId
            End Get
            Set(ByVal value As RenleTro.RFID.EPCglobal.TDS.EPCEncoding)
                ' Setting a tag always regenerates mEPCData from it, and setting Nothing discards
                ' any raw text too.
                If (value IsNot Nothing) Then
                    mTagId = value
                    mEPCData = mTagId.GetHexStringFull()
                Else
                    mTagId = Nothing
                    mEPCData = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' Clone shares this object between the original and the copy rather than copying it.
        ''' </summary>
        Protected mTagId As RenleTro.RFID.EPCglobal.TDS.EPCEncoding

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''   Gets the tag as a MIDALOR96 tag
        ''' </summary>
        ''' <value>
        '''   A Midalor96 tag (and appropriate derived class), or nothing 
        '''   if tag is not a MIDALOR96 tag
        ''' </value>
        ''' -----------------------------------------------------------------------------
        <XmlIgnore()> _
        Public ReadOnly Property MidalorTag() As MIDALOR96
            Get
                ' Nothing when no tag was parsed or the parsed tag is of another type.
                Return TryCast(TagId, MIDALOR96)
            End Get
        End Property

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''   Gets the tag as a Midalor96A tag (and appropriate derived class)
        ''' </summary>
        ''' <value>
        '''   A Midalor96A tag (and appropriate derived class), or nothing 
        '''   if tag is not a Midalor96A tag (or derived class).
        ''' </value>
        ''' -----------------------------------------------------------------------------
        <XmlIgnore()> _
        Public ReadOnly Property Midalor96ATag() As MIDALOR96A
            Get
                Return TryCast(TagId, MIDALOR96A)
            End Get
        End Property

        ''' <summary>
        '''   Station name
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=2)> _
        Public StationName As String

        ''' <summary>
        '''   Reader ID
        ''' </summary>
        ''' <value>
        '''   Absolute NetId of the reader reporting this tag observation
        ''' </value>
        <DataMember(IsRequired:=True, Order:=3)> _
        Public ReaderId As Integer

        ''' <summary>
        '''   Antenna
        ''' </summary>
        ''' <value>
        '''   Decimal zero-based index of the antenna of the specified reader reporting this tag observation
        ''' </value>
        <DataMember(IsRequired:=True, Order:=4)> _
        Public Antenna As Integer

        '----------------------------------------------------------------
        ' Enumerate tag observation types
        '----------------------------------------------------------------
        Public Enum ObservationType
            ''' <summary>
            ''' ObsType is a data member, so these members are part of the service contract. A new
            ''' member also needs a char in both ObservationTypeToChar and SetObsType, or it is sent
            ''' as '?' and read back as Unknown.
            ''' </summary>
            Unknown = 0
            Initialize = 1
            FailedTag = 2
            Visibility = 3
            Modified = 4
            ''' <summary>
            ''' Scrapping observation
            ''' </summary>
            Scrap = 5
        End Enum

        ''' <summary>
        ''' Order values fix the element order of the data contract. Changing an Order or IsRequired
        ''' value changes what both sides must send and accept.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=5)> _
        Public ObsType As ObservationType

        ''' <summary>
        ''' Neither constructor sets ErrorCode or Code1, so they stay 0 and Nothing unless assigned
        ''' afterwards.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=6)> _
        Public ErrorCode As Integer

        <DataMember(IsRequired:=True, Order:=7)> _
        Public Code1 As String

        <DataMember(IsRequired:=True, Order:=8)> _
        Public OrderNumber As String

        <DataMember(IsRequired:=True, Order:=9)> _
        Public LotNumber As String

        <DataMember(IsRequired:=True, Order:=10)> _
        Public CustomerNumber As String

#End Region
#Region " Methods "

        ''' <summary>
        '''   Convert tag to XML string
        ''' </summary>
        <XmlElement("TagId")> _
        Protected Property XmlTagId() As String
            Get
                Return mTagId.ToString()
            End Get
            Set(ByVal TagString As String)
                ' Writes the field directly, bypassing the TagId setter, so mEPCData is not
                ' updated here. If parsing fails, mTagId stays Nothing.
                mTagId = Nothing
                EPCEncodingFactory.TryParse(TagString, mTagId)
            End Set
        End Property

        ''' <summary>
        '''   Get the tag as a string
        ''' </summary>
        ''' <value>
        '''   Attempts to get the tag as a complete URI -- however, if
        '''   not possible (because the tag could not be parsed), the
        '''   raw data of the tag is returned as a string
        ''' </value>
        ''' <remarks>
        '''   This code is intended to minimize data loss.
        ''' </remarks>
        Public ReadOnly Property TagAsString() As String
            Get
                ' The tag URI is preferred. The raw text is returned only when no tag was parsed,
                ' so unparseable reads still show their data.
                If (mTagId IsNot Nothing) Then
                    Return mTagId.GetTagUriString
                Else
                    Return mEPCData
                End If
            End Get
        End Property


        ''' <summary>
        '''   Compute the char value for a tag observation type
        ''' </summary>
        ''' <remarks>
        '''   This is a common code snippet for converting observation
        '''   type to char
        ''' </remarks>
        Public Shared Function ObservationTypeToChar(ByVal ObsType As ObservationType) As Char
            ' Must stay the inverse of SetObsType, so every char other than '?' maps back to the
            ' same member. Unknown and any undefined numeric value give '?'.
            Select Case ObsType
                Case ObservationType.Initialize
                    Return "I"c
                Case ObservationType.FailedTag
                    Return "F"c
                Case ObservationType.Visibility
                    Return "V"c
                Case ObservationType.Modified
                    Return "M"c
                Case ObservationType.Scrap
                    Return "S"c
                Case Else
                    Return "?"c
            End Select
        End Function

        Public ReadOnly Property ObsTypeAsChar() As Char
            Get
                Return ObservationTypeToChar(ObsType)
            End Get
        End Property

        ''' <summary>
        '''   Sets the observation type from its char value
        ''' </summary>
        Public Sub SetObsType(ByVal value As Char)
            ' Matching is case-sensitive, so lowercase letters and any other char give Unknown.
            Select Case value
                Case "I"c
                    ObsType = ObservationType.Initialize
                Case "F"c
                    ObsType = ObservationType.FailedTag
                Case "V"c
                    ObsType = ObservationType.Visibility
                Case "M"c
                    ObsType = ObservationType.Modified
                Case "S"c
                    ObsType = ObservationType.Scrap
                Case Else
                    ObsType = ObservationType.Unknown
            End Select
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''   Clone a tag id (shallow copy)
        ''' </summary>
        ''' <returns>
        '''   A clone of the current tag id
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Public Function Clone() As TagObservation
            ' Fields are copied directly so the EPC data is not parsed again. mTagId is the same
            ' object in both copies, and RecordId is not copied and stays 0.
            Return New TagObservation() With {.Timestamp = Timestamp, _
                                               .mEPCData = mEPCData, _
                                               .mTagId = mTagId, _
                                               .StationName = StationName, _
                                               .ReaderId = ReaderId, _
                                               .Antenna = Antenna, _
                                               .ObsType = ObsType, _
                                               .ErrorCode = ErrorCode, _
                                               .Code1 = Code1, _
                                               .OrderNumber = OrderNumber, _
                                               .LotNumber = LotNumber, _
                                               .CustomerNumber = CustomerNumber}
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''   Pretty print tag data
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function ToString() As String
            Return String.Format("{0} - Tag = {1}, Location = {2}.{3}.{4} :: " & _
                                 "Type = {5}, Err = {6}, Code1 = {7}," & _
                                 "Order # = {8}, Lot # = {9}, Customer # = {10}", _
                                 Timestamp, TagAsString, StationName, ReaderId, _
                                 Antenna, ObsType, ErrorCode.ToString, Code1, _
                                 OrderNumber, LotNumber, CustomerNumber)
        End Function

        ''' <summary>
        ''' Runs once, on first use of the type. If LicenseManager.Validate throws, the type
        ''' initializer fails and every later use of TagObservation in the process throws
        ''' TypeInitializationException.
        ''' </summary>
        Shared Sub New()
            System.ComponentModel.LicenseManager.Validate(GetType(TagObservation))
        End Sub

#End Region

    End Class
End Namespace
