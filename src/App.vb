Imports System.IO
Imports Westwind.Utilities.Configuration

''' <summary>
''' The stored configuration of the service, kept in an XML file beside the executable.
''' </summary>
Public Class MonitorServiceConfiguration
    Inherits AppConfiguration

    Public Property ConfigurationDone As Boolean
    Public Property SMTPHost As String
    Public Property EmailFromAdrs As String
    Public Property EmailLevel1Addresses As String
    Public Property EmailLevel2Addresses As String
    Public Property CabineTRACKDatabase As String
    Public Property CabineTRACKServer As String
    Public Property CabineTRACKIntegratedSecurity As Boolean
    Public Property CabineTRACKUserId As String
    Public Property CabineTRACKPassword As String
    Public Property SnapshotDatabase As String
    Public Property SnapshotServer As String
    Public Property SnapshotIntegratedSecurity As Boolean
    Public Property SnapshotUserId As String
    Public Property SnapshotPassword As String
    Public Property EventLogPurgeDays As Integer
    Public Property TagObservationLogPurgeDays As Integer
    ''' <summary>
    ''' The initializer runs when the object is constructed, before Initialize in App.Load reads the
    ''' file. This settings value is therefore only the fallback for a file that does not set it.
    ''' </summary>
    Public Property AlarmsPugeDays As Integer = My.Settings.AlarmsPugeDays
    ''' <summary>Minutes before an alarm is mailed again, to the level 2 addresses.</summary>
    Public Property Level1AlarmTimeout As Integer = My.Settings.Level1AlarmTimeout
    Public Property Level1GroupPin As String
    Public Property Level2GroupPin As String
    Public Property CoreEndpointName As String
    ''' <summary>Minutes without a posting before the posting monitor raises an alarm.</summary>
    Public Property PostingActivityTimeout As Integer = 60

    ''' <summary>
    ''' Combined with the application base directory rather than the working directory, so a service
    ''' started from another folder still finds the file.
    ''' </summary>
    Private Const FILE_NAME As String = "CabineTRACKHostMonitor.config.xml"

    ''' <summary>
    ''' The Westwind base class asks for this provider when it initializes. Both arguments are
    ''' ignored, and every read and write goes to the one XML file.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As IConfigurationProvider
        Return New XmlFileConfigurationProvider(Of MonitorServiceConfiguration) With {
            .XmlConfigurationFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FILE_NAME)}
    End Function

End Class

Public Class App

    ''' <summary>
    ''' Loaded by the shared initializer, that is, when an App shared member is first used.
    ''' Assigning the result of Load again rereads the file.
    ''' </summary>
    Public Shared Property Configuration As MonitorServiceConfiguration = Load()

    Public Shared Function Load() As MonitorServiceConfiguration
        Dim config As New MonitorServiceConfiguration()
        ' Without Initialize, the provider is never run and only the property defaults apply.
        config.Initialize()
        Return config
    End Function

End Class
