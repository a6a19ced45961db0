Imports System.Runtime.Serialization

Namespace RenleTro.GalaxyTrack.Midalor

    ' Datacontract for reply SalesData
    <Serializable()>
    <DebuggerDisplay("{ToString(),nq}")>
    <DataContract()>
    Public Class SalesDataReply
        Inherits CoreMessage

        ' Customer
        <DataMember(Order:=0)>
        Public CustomerNumber As String

        ' Sales Order
        <DataMember(Order:=1)>
        Public SalesOrder As String

        ' Begin SN
        <DataMember(Order:=2)>
        Public BeginSN As String

        ' End SN
        <DataMember(Order:=3)>
        Public EndSN As String

        ' Prefix
        <DataMember(Order:=4)>
        Public Prefix As String

        ' Default New
        Public Sub New()
            MyBase.New()
        End Sub

        ' New With Error info
        Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
            MyBase.New(ErrCode, ErrMsg)
        End Sub

        ' New with Return class
        Public Sub New(ByVal ErrMessage As CoreMessage)
            MyBase.New(ErrMessage)
        End Sub

        ' New 
        Public Sub New(ByVal CustomerNo As String,
                   ByVal SalesOrder As String,
                   ByVal BeginSN As String,
                   ByVal EndSN As String,
                   ByVal Prefix As String
                   )
            ' The error fields keep their defaults: Success, an empty message and the construction
            ' time.
            Me.CustomerNumber = CustomerNo
            Me.SalesOrder = SalesOrder
            Me.BeginSN = BeginSN
            Me.EndSN = EndSN
            Me.Prefix = Prefix
        End Sub

        ' Instance method to copy values from another SalesDataReply object
        Public Sub Copy(ByVal value As SalesDataReply)
            ' Only the sales fields are copied. ErrCode, ErrMsg and CurrentTime stay as they were
            ' on this object.
            Me.CustomerNumber = value.CustomerNumber
            Me.SalesOrder = value.SalesOrder
            Me.BeginSN = value.BeginSN
            Me.EndSN = value.EndSN
            Me.Prefix = value.Prefix
        End Sub

        ' Overload ToString to serialize data to a formatted string
        Public Overrides Function ToString() As String
            ' The error code and message are not in this text, so a failed reply prints only its
            ' sales fields.
            Return String.Format("CustomerNo={0}, SalesOrder={1}, BeginSN={2}, EndSN={3}, Prefix={4}",
                                 Me.CustomerNumber, Me.SalesOrder, Me.BeginSN, Me.EndSN, Me.Prefix)
        End Function

        ' Compares if two SalesDataReply objects have the same properties
        Public Shared Function Compare(ByVal sd1 As SalesDataReply, ByVal sd2 As SalesDataReply) _
                            As Boolean
            ' Error fields are ignored. VB string equality treats Nothing and "" as equal, so an
            ' unset field matches an empty one.
            Return (sd1.CustomerNumber = sd2.CustomerNumber _
                And sd1.SalesOrder = sd2.SalesOrder _
                And sd1.BeginSN = sd2.BeginSN _
                And sd1.EndSN = sd2.EndSN _
                And sd1.Prefix = sd2.Prefix
                )
        End Function

        ' Compares if two SalesDataReply objects have the same properties
        Public Overloads Function CompareTo(ByVal value As SalesDataReply) As Boolean
            Return Compare(Me, value)
        End Function

        ' Equality operator compares if two SalesDataReply objects have the same properties
        Public Shared Operator =(ByVal sd1 As SalesDataReply, ByVal sd2 As SalesDataReply) _
                        As Boolean
            ' A Nothing operand throws instead of returning False. Use Is Nothing for null checks.
            Return sd1.CompareTo(sd2)
        End Operator

        ' Inequality operator compares if two SalesDataReply objects have different properties
        Public Shared Operator <>(ByVal sd1 As SalesDataReply, ByVal sd2 As SalesDataReply) _
                        As Boolean
            ' Same as =: both operands must be set.
            Return Not sd1.CompareTo(sd2)
        End Operator

    End Class

End Namespace
