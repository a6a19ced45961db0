Imports System.Runtime.Serialization

Namespace RenleTro.GalaxyTrack.Midalor

    ' Datacontract for DataService Reply
    <Serializable()>
    <DebuggerDisplay("{ToString(),nq}")>
    <DataContract()>
    Public Class StationStatus

        ' Station uptime
        <DataMember(Order:=0)>
        Public UpTime As TimeSpan

        ' Service is Online
        <DataMember(Order:=1)>
        Public IsOnLine As Boolean

        ' System is Enabled 
        <DataMember(Order:=2)>
        Public IsEnabled As Boolean

        ' System is Running
        <DataMember(Order:=3)>
        Public IsRunning As Boolean

        ' Reader is Online
        <DataMember(Order:=4)>
        Public ReaderIsOnline As Boolean

        ' Default New
        Public Sub New()

        End Sub

        ' New 
        Public Sub New(ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderIsOnline As Boolean)
            ' This constructor always marks the station online. The default constructor leaves
            ' every flag False.
            Me.UpTime = UpTime
            Me.IsOnLine = True
            Me.IsEnabled = IsEnabled
            Me.IsRunning = IsRunning
            Me.ReaderIsOnline = ReaderIsOnline
        End Sub

        ' Instance method to copy values from another StationStatus object
        Public Sub Copy(ByVal StnStatus As StationStatus)
            ' Throws if StnStatus is Nothing. UpTime is copied along with the flags.
            Me.UpTime = StnStatus.UpTime
            Me.IsOnLine = StnStatus.IsOnLine
            Me.IsEnabled = StnStatus.IsEnabled
            Me.IsRunning = StnStatus.IsRunning
            Me.ReaderIsOnline = StnStatus.ReaderIsOnline
        End Sub

        ' Reset members to default values
        Public Sub Reset()
            ' New TimeSpan is zero length.
            Me.UpTime = New TimeSpan
            Me.IsOnLine = False
            Me.IsEnabled = False
            Me.IsRunning = False
            Me.ReaderIsOnline = False
        End Sub

        ' Overload ToString to serialize data to a formatted string
        Public Overrides Function ToString() As String
            ' UpTime is left out, so two statuses that print the same text can still compare
            ' unequal.
            Return String.Format(
                "IsOnLine={0}, IsEnabled={1}, IsRunning={2}, ReaderIsOnline={3}",
                If(IsOnLine, "True", "False"),
                If(IsEnabled, "True", "False"),
                If(IsRunning, "True", "False"),
                If(ReaderIsOnline, "True", "False")
                )
        End Function

        ' Compares if two StationStatus objects have the same properties
        Public Shared Function Compare(ByVal ss1 As StationStatus, ByVal ss2 As StationStatus) _
                            As Boolean
            ' And evaluates all five tests. Because UpTime is included, statuses differing only in
            ' uptime are unequal. Either argument being Nothing throws.
            Return (ss1.UpTime = ss2.UpTime _
                And ss1.IsOnLine = ss2.IsOnLine _
                And ss1.IsEnabled = ss2.IsEnabled _
                And ss1.IsRunning = ss2.IsRunning _
                And ss1.ReaderIsOnline = ss2.ReaderIsOnline _
                )
        End Function

        ' Compares if two StationStatus objects have the same properties
        Public Overloads Function CompareTo(ByVal StnStatus As StationStatus) As Boolean
            Return Compare(Me, StnStatus)
        End Function

        ' Equality operator compares if two StationStatus objects have the same properties
        Public Shared Operator =(ByVal ss1 As StationStatus, ByVal ss2 As StationStatus) _
                        As Boolean
            ' Because = is overloaded, "status = Nothing" throws instead of returning False. Use
            ' Is Nothing for null checks.
            Return ss1.CompareTo(ss2)
        End Operator

        ' Inequality operator compares if two StationStatus objects have different properties
        Public Shared Operator <>(ByVal ss1 As StationStatus, ByVal ss2 As StationStatus) _
                        As Boolean
            ' Same rule as =: a Nothing operand throws, so test with IsNot Nothing.
            Return Not ss1.CompareTo(ss2)
        End Operator

    End Class

End Namespace
