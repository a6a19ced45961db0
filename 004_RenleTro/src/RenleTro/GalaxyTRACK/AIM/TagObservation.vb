' Holds one sighting of a tag: when it was read, at which station, on which reader and antenna,
' what kind of observation it was, plus an error code and a free text code. The tag is kept twice,
' as the raw string in mEPCData and as a parsed EPCEncoding in mTagId, and the EPCData and TagId
' setters keep the two in step. DataMember orders 0 to 7 fix the data contract layout, with
' EPCData at order 1. The XmlIgnore and XmlElement attributes steer XmlHelper's XML round trip.
' ObservationType converts to and from a single letter in both directions.
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

Namespace RenleTro.GalaxyTRACK.AIM
#Region "   TagObservation Class   "
''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/type/*" />
<Serializable(),CLSCompliant(False)> _
<DataContract(Namespace:="urn:RenleTro/GalaxyTRACK/AIM")> _
<DebuggerDisplay("{ToString(),nq}")> _
Public Class TagObservation
#Region "   Public Nested Enums    "

    ''' <summary>
    ''' Unknown is 0, the default for a new instance; ObservationTypeToChar turns it into "?" and
    ''' SetObsType turns any unrecognised letter back into it.
    ''' </summary>
    Public Enum ObservationType
        Unknown = 0
        Initialize = 1
        FailedTag = 2
        Visibility = 3
        Modified = 4
        PaintMismatch = 5
        Scrap = 6
    End Enum
#End Region ' Public Nested Enums
#Region "   Fields  "

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/field[@name='RecordId']/*" />
    <XmlIgnore()> _
    Public RecordId As Int64

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/field[@name='Timestamp']/*" />
    <DataMember(Order:=0, IsRequired:=True)> _
    Public Timestamp As DateTime

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/field[@name='EPCData']/*" />
    Protected mEPCData As String

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/field[@name='TagId']/*" />
    Protected mTagId As EPCEncoding

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/field[@name='StationName']/*" />
    <DataMember(Order:=2, IsRequired:=True)> _
    Public StationName As String

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/field[@name='ReaderId']/*" />
    <DataMember(Order:=3, IsRequired:=True)> _
    Public ReaderId As Int32

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/field[@name='Antenna']/*" />
    <DataMember(Order:=4, IsRequired:=True)> _
    Public Antenna As Int32

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/field[@name='ObsType']/*" />
    <DataMember(Order:=5, IsRequired:=True)> _
    Public ObsType As ObservationType

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/field[@name='ErrorCode']/*" />
    <DataMember(Order:=6, IsRequired:=True)> _
    Public ErrorCode As Integer

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/field[@name='Code1']/*" />
    <DataMember(Order:=7, IsRequired:=True)> _
    Public Code1 As String

#End Region ' Fields
#Region "   Constructors   "

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/method[@name='New1']/*" />
    Public Sub New()
        ' Default initializaton
    End Sub

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/method[@name='New3']/*" />
    Public Sub New(ByVal Timestamp As DateTime, ByVal EPCData As String, ByVal StationName As String, ByVal ReaderId As Int32, ByVal Antenna As Int32, ByVal ObsType As TagObservation.ObservationType)
        Me.Timestamp = Timestamp
        ' Goes through the property rather than the field so the string is parsed and TagId is
        ' filled when parsing succeeds.
        Me.EPCData = EPCData ' Call Property to initialize TagId
        Me.StationName = StationName
        Me.ReaderId = ReaderId
        Me.Antenna = Antenna
        Me.ObsType = ObsType
    End Sub

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/method[@name='New4']/*" />
    Public Sub New(ByVal Timestamp As DateTime, ByVal TagId As Global.RenleTro.RFID.EPCglobal.TDS.EPCEncoding, ByVal StationName As String, ByVal ReaderId As Int32, ByVal Antenna As Int32, ByVal ObsType As TagObservation.ObservationType)
        Me.Timestamp = Timestamp
        ' The TagId setter also rewrites mEPCData from the tag's ToString, so the string form
        ' always matches the supplied encoding.
        Me.TagId = TagId
        Me.StationName = StationName
        Me.ReaderId = ReaderId
        Me.Antenna = Antenna
        Me.ObsType = ObsType
    End Sub

#End Region ' Constructors
#Region "   Public Properties   "

    ''' <summary>
    ''' Takes part in the data contract only through this property, so deserialising the contract
    ''' runs the same parse as the constructor.
    ''' </summary>
    <DataMember(Order:=1, IsRequired:=True)> _
    Public Property EPCData() As String
        Get
            Return mEPCData
        End Get
        Set(ByVal Value As String)
            ' On success mEPCData ends up as the parsed tag's ToString, which can differ from the
            ' text passed in. On failure the raw text is stored so it is not lost.
            If (Value IsNot Nothing) Then
                ' Clear TagId first so a failed parse leaves a consistent state
                Me.TagId = Nothing
                Dim data As String = Value

                ' parsedTag starts as Nothing because TagId was just cleared. Whatever the parser
                ' leaves in it is then stored through the TagId setter, which also rewrites
                ' mEPCData.
                Dim parsedTag As EPCEncoding = Me.TagId
                Dim parsed As Boolean = EPCTag.ParseEpcString(data, parsedTag)
                Me.TagId = parsedTag
                If (Not parsed) Then
                    ' Runs after the TagId assignment, so the raw input wins over any string that
                    ' assignment wrote.
                    mEPCData = Value
                End If

            Else
                ' Set both to Nothing
                mEPCData = Nothing
                ' Both fields are cleared directly; assigning Nothing to TagId would have the same
                ' effect.
                mTagId = Nothing
            End If
        End Set
    End Property

    <XmlIgnore()> _
    Public Property TagId() As Global.RenleTro.RFID.EPCglobal.TDS.EPCEncoding
        Get
            Return mTagId
        End Get
        Set(ByVal Value As Global.RenleTro.RFID.EPCglobal.TDS.EPCEncoding)
            ' The string is derived from the tag, never the other way round, so a non-null TagId
            ' always matches mEPCData.
            If (Value IsNot Nothing) Then
                mTagId = Value
                mEPCData = mTagId.ToString()
            Else
                mTagId = Nothing
                mEPCData = Nothing
            End If
        End Set
    End Property

    <XmlIgnore()> _
    Public ReadOnly Property AIMTag() As AIM128
        Get
            ' TryCast gives Nothing when no tag is set or the tag is not an AIM128, so callers
            ' must check for Nothing.
            Return TryCast(TagId, AIM128)
        End Get
    End Property

    <XmlIgnore()> _
    Public ReadOnly Property AIM96Tag() As AIM96
        Get
            ' Same as AIMTag, but for the 96-bit AIM96 encoding.
            Return TryCast(TagId, AIM96)
        End Get
    End Property

#End Region ' Public Properties
#Region "   Xml Information Shadowing Support   "

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/method[@name='XmlTagId']/*" />
    <XmlElement("TagId")> _
    Protected Property XmlTagId() As String
        Get
            Return mTagId.ToString()
        End Get
        Set(ByVal Value As String)
            ' Writes mTagId directly, so mEPCData is left untouched when the XML value is parsed.
            Me.mTagId = Nothing
            Dim data As String = Value
            EPCTag.ParseEpcString(data, Me.mTagId)
        End Set
    End Property

    Public ReadOnly Property TagAsString() As String
        Get
            ' Prefers the parsed tag's text. It falls back to the raw string kept when parsing
            ' failed, and returns Nothing only when both are unset.
            If (mTagId IsNot Nothing) Then
                Return mTagId.ToString()
            Else
                Return mEPCData
            End If
        End Get
    End Property

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/method[@name='ObsTypeToChar']/*" />
    Public Shared Function ObservationTypeToChar(ByVal ObsType As TagObservation.ObservationType) As Char
        ' Undefined enum values, such as a cast from 9, fall to Case Else and give "?" just like
        ' Unknown.
        Select Case ObsType
            Case ObservationType.Initialize
                Return "I"c
            Case ObservationType.FailedTag
                Return "F"c
            Case ObservationType.Visibility
                Return "V"c
            Case ObservationType.Modified
                Return "M"c
            Case ObservationType.PaintMismatch
                Return "P"c
            Case ObservationType.Scrap
                Return "S"c
            Case Else
                Return "?"c
        End Select
    End Function

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/method[@name='ObsTypeAsChar']/*" />
    Public ReadOnly Property ObsTypeAsChar() As Char
        Get
            Return ObservationTypeToChar(Me.ObsType)
        End Get
    End Property

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/method[@name='SetObsType']/*" />
    Public Sub SetObsType(ByVal value As Char)
        ' Matching is case sensitive: "I" gives Initialize, but "i" gives Unknown. Round trip
        ' example: Scrap gives "S", and SetObsType("S") gives Scrap again.
        Select Case value
            Case "I"c
                ObsType = ObservationType.Initialize
            Case "F"c
                ObsType = ObservationType.FailedTag
            Case "V"c
                ObsType = ObservationType.Visibility
            Case "M"c
                ObsType = ObservationType.Modified
            Case "P"c
                ObsType = ObservationType.PaintMismatch
            Case "S"c
                ObsType = ObservationType.Scrap
            Case Else
                ObsType = ObservationType.Unknown
        End Select
    End Sub

#End Region ' Xml Information Shadowing Support

#Region "   ToXmlString/FromXmlString  "
    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/method[@name='Clone']/*" />
    Public Function Clone() As TagObservation
        ' Fields are copied directly so nothing is parsed again. mTagId is a reference type, so
        ' the clone shares the same encoding object. RecordId is not copied and stays 0 in the
        ' clone.
        Dim obs As New TagObservation()
        obs.Timestamp = Me.Timestamp
        obs.mEPCData = Me.mEPCData
        obs.mTagId = Me.mTagId
        obs.StationName = Me.StationName
        obs.ReaderId = Me.ReaderId
        obs.Antenna = Me.Antenna
        obs.ObsType = Me.ObsType
        obs.ErrorCode = Me.ErrorCode
        obs.Code1 = Me.Code1

        Return obs
    End Function

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/method[@name='ToXmlString']/*" />
    Public Function XmlSerialize() As String
        ' Serialises through XmlHelper, so only members visible to that XML path appear. TagId,
        ' AIMTag and AIM96Tag are excluded by XmlIgnore.
        Return XmlHelper.XmlSerialize(Of TagObservation)(Me)
    End Function

    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/method[@name='FromXmlString']/*" />
    Public Shared Function Deserialize(ByVal XmlText As String) As TagObservation
        ' Builds a new instance from XML text. The EPCData and XmlTagId setters run during this,
        ' so the tag is parsed as it is read.
        Return XmlHelper.XmlDeserialize(Of TagObservation)(XmlText)
    End Function

#End Region ' ToXmlString/FromXmlString

#Region " Simple Convenience ToString Method - For Debugging   "
    ''' <include file="Docs.xml" path="Docs/doc[@name='TagObservation']/method[@name='ToString']/*" />
    Public Overrides Function ToString() As String
        ' The doubled braces print literal { and }. The tag is shown through TagAsString, so an
        ' unparsed raw string still appears.
        Return String.Format("{{Timestamp:{0}, EPCData: {1}, StationName: {2}, ReaderId: {3}, Antenna: {4}, ObsType: {5}, Error: {6}, Code1: {7}}}", _
                             Timestamp, TagAsString, StationName, ReaderId, Antenna, ObsType, ErrorCode.ToString(), Code1)
    End Function

#End Region ' Simple Convenience ToString Method - For Debugging
End Class
#End Region ' TagObservation Class
End Namespace
