' Holds one station's serializable settings, with an IP address that is normalized as it is
' assigned. The copy constructor and Compare cover the same ten values, so a new field must be
' added to both to take part in copying and equality. The = and <> operators and CompareTo all
' delegate to Compare.
Imports System.Runtime.Serialization
Imports RenleTro.Utility

<DebuggerDisplay("{ToString(),nq}")> _
<DataContract()> _
Public Class StationConfig
   <DataMember> Public Name As String = Nothing
   <DataMember> Public Description As String = Nothing
   <DataMember> Public StationAlias As String = Nothing
   <DataMember> Public AlarmNotificationsActive As Boolean = False
   <DataMember> Public DoNotMonitorAfterHours As Boolean = False
   <DataMember> Public GroupName As String = Nothing
   ''' <summary>
   ''' Assigning Nothing to an Integer yields 0, so the three tag-activity values start at zero.
   ''' </summary>
   <DataMember> Public TagActivityMin As Integer = Nothing
   <DataMember> Public TagActivityMax As Integer = Nothing
   <DataMember> Public TagActivityTimePeriod As Integer = Nothing
   Protected mIPAddress As String = Nothing

   Public Sub New()
   End Sub

   Public Sub New(ByVal [Name] As String, ByVal Description As String, ByVal IPAddress As String)
      Me.Name = [Name]
      Me.Description = Description
      ' Goes through the property setter, so an unparsable address is stored as Nothing.
      Me.IPAddress = IPAddress
      Me.StationAlias = Nothing
   End Sub

   Public Sub New(ByVal StnInfo As StationConfig)
      Name = StnInfo.Name
      Description = StnInfo.Description
      ' Reads the backing field directly, because the source value was already normalized when it
      ' was set and needs no second parse.
      mIPAddress = StnInfo.mIPAddress
      StationAlias = StnInfo.StationAlias
      AlarmNotificationsActive = StnInfo.AlarmNotificationsActive
      DoNotMonitorAfterHours = StnInfo.DoNotMonitorAfterHours
      GroupName = StnInfo.GroupName
      TagActivityMin = StnInfo.TagActivityMin
      TagActivityMax = StnInfo.TagActivityMax
      TagActivityTimePeriod = StnInfo.TagActivityTimePeriod
   End Sub

   <DataMember> _
   Public Property IPAddress() As String
      Get
         Return mIPAddress
      End Get
      Set(ByVal value As String)
         mIPAddress = StationConfig.FormatIPAddress(value)
      End Set
   End Property

   Public Overrides Function ToString() As String
      Return Str.Printf("{0}:{1}:{2}:{3}", Name, Description, Me.IPAddress, StationAlias)
   End Function

   Public Shared Function Compare(ByVal sc1 As StationConfig, ByVal sc2 As StationConfig) As Boolean
      ' Strings match ignoring case, and two Nothing strings compare as equal. Integers and
      ' booleans must match exactly. VB And evaluates every term rather than stopping at the first
      ' mismatch.
      Return String.Compare(sc1.Name, sc2.Name, True) = 0 And _
             String.Compare(sc1.Description, sc2.Description, True) = 0 And _
             String.Compare(sc1.IPAddress, sc2.IPAddress, True) = 0 And _
             String.Compare(sc1.StationAlias, sc2.StationAlias, True) = 0 And _
             sc1.AlarmNotificationsActive = sc2.AlarmNotificationsActive And _
             sc1.DoNotMonitorAfterHours = sc2.DoNotMonitorAfterHours And _
             String.Compare(sc1.GroupName, sc2.GroupName, True) = 0 And _
             sc1.TagActivityMin = sc2.TagActivityMin And _
             sc1.TagActivityMax = sc2.TagActivityMax And _
             sc1.TagActivityTimePeriod = sc2.TagActivityTimePeriod
   End Function

   Public Function CompareTo(ByVal StnConfig As StationConfig) As Boolean
      Return StationConfig.Compare(Me, StnConfig)
   End Function

   Public Shared Operator =(ByVal sc1 As StationConfig, ByVal sc2 As StationConfig) As Boolean
      Return StationConfig.Compare(sc1, sc2)
   End Operator

   Public Shared Operator <>(ByVal sc1 As StationConfig, ByVal sc2 As StationConfig) As Boolean
      Return Not StationConfig.Compare(sc1, sc2)
   End Operator

   Protected Shared Function FormatIPAddress(ByVal IPAddress As String) As String
      Try
         ' Parse followed by ToString yields the canonical text, so "0:0:0:0:0:0:0:1" becomes
         ' "::1".
         Return System.Net.IPAddress.Parse(IPAddress).ToString
      Catch ex As Exception
         ' Any parse failure, including Nothing or malformed input, gives Nothing instead of an
         ' exception.
         Return Nothing
      End Try
   End Function
End Class
