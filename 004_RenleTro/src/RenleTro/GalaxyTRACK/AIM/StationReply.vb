' Defines the data contract that station calls return, marking success or failure and optionally
' describing the station. Three constructors set up the normal, error and look-up cases. ToString
' formats whichever case IsError selects.
Option Strict On 
Option Explicit On 

Imports System.Runtime.Serialization

Namespace RenleTro.GalaxyTRACK.AIM
    ''' <summary>
    ''' Members are serialized in the order of their Order values, 0 through 5.
    ''' </summary>
    <DataContract()> _
    Public Class StationReply
        'No field has IsRequired = True, so they can all be left out
        <DataMember(IsRequired:=False, order:=0)> _
        Public CurrentTime As DateTime
        <DataMember(IsRequired:=False, order:=1)> _
        Public ErrorMsg As String = Nothing
        <DataMember(IsRequired:=False, order:=2)> _
        Public IsError As Boolean = False
        <DataMember(IsRequired:=False, order:=3)> _
        Public StationDescription As String
        <DataMember(IsRequired:=False, order:=4)> _
        Public StationIPAddress As String
        <DataMember(IsRequired:=False, order:=5)> _
        Public StationName As String

        ' Minimal Constructor: No Error (normal reply)
        Sub New()
            ' Only this constructor stamps CurrentTime; the other two leave it at DateTime's
            ' default value. On deserialization no constructor runs, so a received value comes
            ' from the message itself.
            CurrentTime = DateTime.Now()
        End Sub

        ' Constructor for Error
        Sub New(ByVal ErrorMsg As String)
            ' Setting IsError makes ToString print only the message; for example, New("Reader
            ' offline") prints "Error: Reader offline".
            IsError = True
            Me.ErrorMsg = ErrorMsg
            StationName = Nothing
            StationDescription = Nothing
            StationIPAddress = Nothing
        End Sub

        ' For "Look-up" style commands
        Sub New(ByVal StationName As String, _
                ByVal StationDescription As String, _
                ByVal StationIPAddress As String)
            IsError = False
            ErrorMsg = Nothing
            Me.StationName = StationName
            Me.StationDescription = StationDescription
            Me.StationIPAddress = StationIPAddress
        End Sub

        Public Overrides Function ToString() As String
            If IsError Then
                Return String.Format("Error: {0}", ErrorMsg)
            Else
                ' Null station fields format as empty text, so a default-constructed reply prints
                ' "Name: , Desc:  , IP: ".
                Return String.Format("Name: {0}, Desc:  {1}, IP: {2}", StationName, StationDescription, StationIPAddress)
            End If
        End Function

    End Class
End Namespace
