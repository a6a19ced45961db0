Imports System.Runtime.Serialization

Namespace RenleTro.GalaxyTrack.Midalor
    ' Serializable data object for data exchange messaging
    <DataContract()>
    Public MustInherit Class CoreMessage

        ' Error or Reply Timestamp
        <DataMember(IsRequired:=True, Order:=0)>
        Public CurrentTime As Date = Date.Now

        ' Error code
        <DataMember(IsRequired:=True, Order:=1)>
        Public ErrCode As ErrorCode = ErrorCode.Success

        ' Error Message
        <DataMember(IsRequired:=True, Order:=2)>
        Public ErrMsg As String = ""

        ' Default New
        Public Sub New()

        End Sub

        ' New With Error info
        Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
            ' Calling Me.New keeps the field defaults, so CurrentTime is the time this object is
            ' built.
            Me.New()
            Me.ErrCode = ErrCode
            Me.ErrMsg = ErrMsg
        End Sub

        ' New with Return class
        Public Sub New(ByVal ErrMessage As CoreMessage)
            ' Only the code and message are copied, not the source's CurrentTime. A Nothing
            ' argument throws here.
            Me.New()
            Me.ErrCode = ErrMessage.ErrCode
            Me.ErrMsg = ErrMessage.ErrMsg
        End Sub

        '-------------------------------------------------------------------------------------
        ' Properties
        '-------------------------------------------------------------------------------------

        ' Returns True if an Error Occurred. Error code 0 is Success.
        Public ReadOnly Property IsError() As Boolean
            Get
                ' True for every nonzero code, transmission errors included.
                Return Me.ErrCode <> ErrorCode.Success
            End Get
        End Property

        ' Returns True if an Transmission Error Occurred.
        Public ReadOnly Property IsTxError() As Boolean
            Get
                ' This relies on every transmission code being ordered at or after RecvError in
                ' ErrorCode. A code added after RecvError counts as a transmission error.
                Return Me.ErrCode >= ErrorCode.RecvError
            End Get
        End Property

    End Class

End Namespace
