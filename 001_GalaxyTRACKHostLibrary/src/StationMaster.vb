' Describes one station as a data contract of name, description, alias and IP address, built on
' CoreMessage so it can also carry an error code and message. The IP setter normalises input
' through IPAddress.Parse and stores Nothing for anything unparsable. Equality is field by field
' over those four values, shared by Compare, CompareTo and the = and <> operators.
Imports Microsoft.VisualBasic
Imports System
Imports System.Net
Imports System.Runtime.Serialization
Imports RenleTro.GalaxyTrack.Midalor

<DataContract()> _
<DebuggerDisplay("{ToString(),nq}")> _
Public Class StationMaster
    Inherits CoreMessage

#Region "Members"

    <DataMember()> Public Name As String
    <DataMember()> Public Description As String
    <DataMember()> Public StationAlias As String
    ''' <summary>
    ''' Holds the normalised address behind IPAddress; the constructors set it directly, bypassing
    ''' FormatIPAddress.
    ''' </summary>
    Protected mIPAddress As String

#End Region

#Region "Constructors"

    Public Sub New()
        Me.Name = Nothing
        Me.Description = Nothing
        Me.StationAlias = Nothing
        Me.mIPAddress = Nothing
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
        Me.Name = Nothing
        Me.Description = Nothing
        Me.StationAlias = Nothing
        Me.mIPAddress = Nothing
    End Sub

#End Region

#Region "Public Interface"

#Region "Overrides"

    Public Overrides Function ToString() As String
        ' String.Join puts ", " between the four values; a Nothing field becomes an empty slot, as
        ' in "A, , , B".
        Return String.Join(", ", Me.Name, Me.Description, Me.IPAddress, Me.StationAlias)
    End Function

    Public Shared Function Compare(ByVal sc1 As StationMaster, ByVal sc2 As StationMaster) As Boolean
        ' And does not short-circuit, so all four comparisons always run; a Nothing argument
        ' throws NullReferenceException when its fields are read, including through the operators.
        Return ((sc1.Name = sc2.Name) And (sc1.Description = sc2.Description) And (sc1.IPAddress = sc2.IPAddress) And (sc1.StationAlias = sc2.StationAlias))
    End Function

    Public Function CompareTo(ByVal StnConfig As StationMaster) As Boolean
        Return Compare(Me, StnConfig)
    End Function

    Public Overloads Shared Operator =(ByVal sc1 As StationMaster, ByVal sc2 As StationMaster) As Boolean
        Return sc1.CompareTo(sc2)
    End Operator

    Public Overloads Shared Operator <>(ByVal sc1 As StationMaster, ByVal sc2 As StationMaster) As Boolean
        Return Not sc1.CompareTo(sc2)
    End Operator

#End Region 'Overrides


#Region "IP Address"

    <DataMember()> Public Property IPAddress() As String
        Get
            Return mIPAddress
        End Get
        Set(ByVal value As String)
            mIPAddress = FormatIPAddress(value)
        End Set
    End Property

#End Region 'IP Address


#End Region 'public interface

#Region "Protected Member"

    Protected Shared Function FormatIPAddress(IPAddress As String) As String
        Try
            ' if it throws, it's badly formed
            Return System.Net.IPAddress.Parse(IPAddress).ToString
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region 'protected member

End Class
