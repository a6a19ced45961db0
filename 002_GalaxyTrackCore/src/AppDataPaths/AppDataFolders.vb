Imports System.Data.SqlClient

Namespace AppDataPaths
Public Module AppDataFolders

    ''' <summary>
    ''' The GalaxyTrack SQL Server connection, built from the SQL settings in App.Configuration.
    ''' User and password are used only without integrated security.
    ''' </summary>
    Public Function GetSqlConnectionString() As String
        Dim conBuilder As New SqlConnectionStringBuilder()
        conBuilder.DataSource = App.Configuration.SQLDataSource
        conBuilder.InitialCatalog = App.Configuration.SQLInitialCatalog
        conBuilder.IntegratedSecurity = App.Configuration.SQLIntegratedSecurity
        If Not App.Configuration.SQLIntegratedSecurity Then
            conBuilder.UserID = App.Configuration.SQLUser
            conBuilder.Password = App.Configuration.SQLPassword
        End If
        Return conBuilder.ConnectionString
    End Function

End Module
End Namespace
