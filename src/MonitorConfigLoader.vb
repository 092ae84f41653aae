Imports System.IO
Imports System.Xml.Serialization
Imports CabineTRACK_Host_Monitor_Service

Namespace Global.App.Holders

    ''' <summary>
    ''' Reads the MonitorConfig settings file that ships beside the service.
    ''' </summary>
    Public NotInheritable Class MonitorConfigLoader

        Public Const SETTINGS_FILE As String = "MonitorConfig.xml"

        Public Shared Property CurrentConfig As New MonitorConfig

        ''' <summary>Loads the settings file; without one the defaults stay.</summary>
        Public Shared Sub InitializeConfig()
            Dim fileName As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, SETTINGS_FILE)
            If Not File.Exists(fileName) Then Return
            Using reader = File.OpenRead(fileName)
                CurrentConfig = CType(New XmlSerializer(GetType(MonitorConfig)).Deserialize(reader), MonitorConfig)
            End Using
        End Sub

        ''' <summary>The CabineTRACK connection string, built from the parts the configuration stores.</summary>
        Public Shared Function GetPrimaryConnectionString() As String
            Dim config = CabineTRACK_Host_Monitor_Service.App.Configuration
            Dim builder As New SqlClient.SqlConnectionStringBuilder With {
                .DataSource = config.CabineTRACKServer,
                .InitialCatalog = config.CabineTRACKDatabase,
                .IntegratedSecurity = config.CabineTRACKIntegratedSecurity}
            If Not config.CabineTRACKIntegratedSecurity Then
                builder.UserID = config.CabineTRACKUserId
                builder.Password = config.CabineTRACKPassword
            End If
            Return builder.ConnectionString
        End Function

    End Class

End Namespace
