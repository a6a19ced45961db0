' Bundles a station's configuration and current status with logon, logoff and last-transaction
' times, as the serializable record returned by GetAllStations and passed in StationChanged
' callbacks. The three logging methods stamp the local clock with DateTime.Now, and logon and
' logoff also copy that same instant into LastTxTime. The read-only properties read through to
' StnMaster, while IsOnLine also tolerates a missing status.
Imports System.ComponentModel

Imports RenleTro.GalaxyTrack.Midalor
Imports RenleTro.Utility
Imports RenleTro.Logger

<Global.System.Runtime.Serialization.DataContractAttribute()>  _
Public Class StationInfo
    <Global.System.Runtime.Serialization.DataMember()>  _
    Public StnMaster As StationMaster
    <Global.System.Runtime.Serialization.DataMember()>  _
    Public StnStatus As StationStatus
    <Global.System.Runtime.Serialization.DataMember()>  _
    Public LastTxTime As DateTime
    <Global.System.Runtime.Serialization.DataMember()>  _
  Public LastTransaction As String
    <Global.System.Runtime.Serialization.DataMember()>  _
  Public LoggedOn As DateTime
    <Global.System.Runtime.Serialization.DataMember()>  _
  Public LoggedOff As DateTime

    ''' <summary>
    ''' Both objects are stored as given, and either may be Nothing.
    ''' </summary>
    Public Sub New(StnConfig As StationMaster, StnStatus As StationStatus)
        StnMaster = StnConfig
        Me.StnStatus = StnStatus
    End Sub
    Public Sub New(StnConfig As StationMaster)
        ' Gives the station a fresh StationStatus so that StnStatus is not Nothing.
        Me.New(StnConfig, New StationStatus)
    End Sub
    Public Sub StationLoggedOn()

        ' The same value goes into LastTxTime, so after a logon LoggedOn and LastTxTime are equal.
        LoggedOn = DateTime.Now
        LastTransaction = "Logon"
        LastTxTime = LoggedOn

    End Sub
    Public Sub StationLoggedOff()

        LoggedOff = DateTime.Now
        LastTransaction = "LogOff"
        LastTxTime = LoggedOff

    End Sub
    ''' <summary>
    ''' Updates only the last-transaction pair; LoggedOn and LoggedOff keep their values.
    ''' </summary>
    Public Sub LogTransaction(TransactionType As String)

        LastTxTime = DateTime.Now
        LastTransaction = TransactionType

    End Sub
#Region "Properties"
    ''' <summary>
    ''' Name of this station as it is defined in the configuration file.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Name() As String
        Get
            ' Name, Description and IPAddress carry no DataMember attribute, so DataContract
            ' serialization leaves them out; they read StnMaster and throw NullReferenceException
            ' if it is Nothing.
            Return StnMaster.Name
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return StnMaster.Description
        End Get
    End Property
    Public ReadOnly Property IPAddress() As String
        Get
            Return StnMaster.IPAddress
        End Get
    End Property
    Public ReadOnly Property IsOnLine() As Boolean
        Get
            ' StnStatus is Nothing when the first constructor was given Nothing, and that case
            ' reports offline.
            If StnStatus IsNot Nothing Then
                Return StnStatus.IsOnLine
            Else
                Return False
            End If
        End Get
    End Property
#End Region
End Class
