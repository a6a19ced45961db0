' Holds only the timestamp, error code and message inherited from CoreMessage. Its constructors
' pass straight to the matching CoreMessage ones: success, an explicit error, or an error copied
' from another message.
Imports System.Runtime.Serialization

Namespace RenleTro.GalaxyTrack.Midalor

    ' Datacontract for common data service replies
    <DataContract()>
    Public Class StationReply
        Inherits CoreMessage
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
            MyBase.New(ErrCode, ErrMsg)
        End Sub

        Public Sub New(ByVal ErrMessage As CoreMessage)
            MyBase.New(ErrMessage)
        End Sub
    End Class

End Namespace
