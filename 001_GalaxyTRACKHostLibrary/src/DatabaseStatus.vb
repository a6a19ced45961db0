' Carries one database's open state and error message as a serializable data contract, with a
' delegate type for handlers told of a change.
Option Strict On
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.Serialization
Imports RenleTro.GalaxyTrack.Midalor

<Serializable(), DataContract()> _
Public Class DatabaseStatus
    <DataMember> Public Database As String
    <DataMember> Public IsOpen As Boolean
    <DataMember> Public ErrMsg As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Database As String, ByVal IsOpen As Boolean, ByVal ErrMsg As String)
        MyBase.New()
        Me.Database = Database
        Me.IsOpen = IsOpen
        Me.ErrMsg = ErrMsg
    End Sub

    ''' <summary>
    ''' Updates state and message in place, leaving Database unchanged.
    ''' </summary>
    Public Sub SetState(ByVal IsOpen As Boolean, ByVal ErrMsg As String)
        Me.IsOpen = IsOpen
        Me.ErrMsg = ErrMsg
    End Sub

End Class

Public Delegate Sub DatabaseStateChangedDelegate(ByVal DbStatus As DatabaseStatus)
