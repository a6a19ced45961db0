Imports System.IO
Imports System.Xml.Serialization

Namespace App
''' <summary>
''' App.Configuration: the service's persisted settings. They are kept in the file SystemManager
''' names (HostConfig.xml) next to the program, loaded on first use and saved by Write.
''' </summary>
Public Module ConfigurationStore
    Public ReadOnly Property Configuration As HostConfiguration = HostConfiguration.Load()
End Module

''' <summary>
''' The stored values. XmlSerializer writes each public field as an element of HostConfig.xml.
''' </summary>
Public Class HostConfiguration
    Public SettingsUpgraded As Boolean
    Public EventLogPurgeDays As Integer
    Public TagObservationLogPurgeDays As Integer
    Public SQLDataSource As String = ""
    Public SQLInitialCatalog As String = ""
    Public SQLIntegratedSecurity As Boolean
    Public SQLUser As String = ""
    Public SQLPassword As String = ""
    Public MidalorDataSource As String = ""
    Public MidalorLinkedDB As String = ""

    Public Shared ReadOnly Property FilePath As String
        Get
            Return Path.Combine(My.Application.Info.DirectoryPath, GalaxyTrack_Core.SystemManager.ConfigFileName)
        End Get
    End Property

    ''' <summary>Reads the file, or gives the defaults when it does not exist yet.</summary>
    Public Shared Function Load() As HostConfiguration
        If Not File.Exists(FilePath) Then Return New HostConfiguration()
        Using s As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            Return CType(New XmlSerializer(GetType(HostConfiguration)).Deserialize(s), HostConfiguration)
        End Using
    End Function

    Public Sub Write()
        Using s As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
            Dim xs As New XmlSerializer(GetType(HostConfiguration))
            xs.Serialize(s, Me)
        End Using
    End Sub
End Class
End Namespace
