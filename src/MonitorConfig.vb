Imports RenleTro.Logger

<Serializable>
<System.Xml.Serialization.XmlInclude(GetType(MonitorConfig))>
Public Class MonitorConfig

    ''' <summary>
    ''' Field names are the XML element names, so renaming one stops existing settings files from
    ''' filling it; a missing element keeps the default shown.
    ''' </summary>
    Public SMTPHost As String = "localhost"
    Public EmailFromAdrs As String = "monitor.service@localhost.local"
    ''' <summary>
    ''' Left empty, mails for that tier fail when built.
    ''' </summary>
    Public EmailLevel1Addresses As String = ""
    Public EmailLevel2Addresses As String = ""

    Public CabineTRACKSqlConnectionString As String = "Data Source=localhost;Initial Catalog=Val_CabineTRACK;Persist Security Info=True;Integrated Security=True"
    Public SnapshotSqlConnectionString As String = "Server=localhost;Initial Catalog=CabineTRACK_Snapshot;Integrated Security=SSPI;"
    Public EventLogPurgeDays As Integer = 30 'Delete Event Entries older than this number of days
    Public TagObservationLogPurgeDays As Integer = 30 'Delete TagObservation values older than this number of days
    Public AlarmsPugeDays As Integer = 30 'Delete Alarms older than this number of days

    Public Level1AlarmTimeout As Integer = 30 'Minutes to wait before sending level 1 alarm

    Public Level1GroupPin As String = "15" 'Group pin for level 1 shift brief
    Public Level2GroupPin As String = "16" 'Group pin for level 2 shift brief

    Public CoreEndpointName As String = "localhost"

End Class
