Imports System.ServiceModel
Imports System.Text.RegularExpressions

''' <summary>The service as mono-service runs it: OnStart and OnStop, with the WCF host closed after each stop.</summary>
Public Class TestService
    Inherits SvcMain

    ''' <summary>
    ''' Calls the protected OnStart directly with no arguments, as mono-service would.
    ''' </summary>
    Public Sub StartService()
        OnStart(Nothing)
        ' Mono's ServiceHost.Open leaves an ambient transaction on the calling thread; the tests' own SQL runs here.
        System.Transactions.Transaction.Current = Nothing
    End Sub

    Public Sub StopService()
        OnStop()
    End Sub
End Class

''' <summary>A WCF client of the monitor service, as a client program makes one.</summary>
<CallbackBehavior(UseSynchronizationContext:=False)>
Public Class MonitorClient
    Implements ICabineTRACKMonitorServiceCallback, IDisposable

    ''' <summary>
    ''' Filled on WCF callback threads and read by test threads, so every access locks the list
    ''' itself. UseSynchronizationContext:=False lets callbacks run on pool threads, so a test
    ''' blocked in WaitFor does not stall their delivery.
    ''' </summary>
    Public ReadOnly Alarms As New List(Of AlarmObservation)
    ''' <summary>
    ''' InstanceContext(Me) routes the service's callbacks into this object. The channel is created
    ''' when the client is constructed but opens only on its first call, unless it is opened
    ''' explicitly as RunningService does.
    ''' </summary>
    Public ReadOnly Service As ICabineTRACKMonitorService =
        New DuplexChannelFactory(Of ICabineTRACKMonitorService)(New InstanceContext(Me), New NetTcpBinding(SecurityMode.None),
                                                               "net.tcp://localhost:750/CabineTRACKHostMonitor").CreateChannel()

    ''' <summary>
    ''' Needs no body; returning normally is all the callback has to do.
    ''' </summary>
    Public Sub Ping() Implements ICabineTRACKMonitorServiceCallback.Ping
    End Sub

    Public Sub UpdateAvailableAlarm(Alarm As AlarmObservation) Implements ICabineTRACKMonitorServiceCallback.UpdateAvailableAlarm
        SyncLock Alarms
            Alarms.Add(Alarm)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Matches on station only, so an alarm of any type counts.
    ''' </summary>
    Public Function Received(station As String) As Boolean
        SyncLock Alarms
            Return Alarms.Any(Function(a) a.Station = station)
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Abort drops the channel at once, without the closing exchange that Close would attempt.
        ' The subscription test relies on the service finding such a client gone when it next
        ' sends to it.
        CType(Service, ICommunicationObject).Abort()
    End Sub
End Class

<Collection("hosts")>
Public Class ServiceTests

    <Fact>
    Public Sub StartAndStopAreLoggedAndTheHostServes()
        Dim service As New TestService()
        service.StartService()
        Using client As New MonitorClient()
            ' GetVersion is the client's only call, so the channel opens and closes around it.
            Assert.NotEmpty(client.Service.GetVersion())
        End Using
        service.StopService()
        Dim texts = Hosts.EventLogTexts()
        ' LastIndexOf picks this run's entries, since the log also holds those of earlier starts.
        ' If "Stopping service." were missing, its index of -1 would fail the comparison.
        Assert.True(texts.LastIndexOf("Starting service.") < texts.LastIndexOf("Stopping service."))
    End Sub

    <Fact>
    Public Sub FirstStartCopiesTheSettingsAndLaterStartsKeepThem()
        Dim settings = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MonitorConfig.xml")
        Dim original = File.ReadAllText(settings)
        ' With the stored configuration file removed, the start below cannot find one left by an
        ' earlier run.
        File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CabineTRACKHostMonitor.config.xml"))
        Dim service As New TestService()
        Try
            ' The lazy .*? stops at the first "<", which is the closing tag, so only the element's
            ' text is replaced. Its parts come back as server "snapshots", database "Snap", an
            ' empty user and integrated security True.
            File.WriteAllText(settings, Regex.Replace(original, "<SnapshotSqlConnectionString>.*?<",
                                                      "<SnapshotSqlConnectionString>Data Source=snapshots;Initial Catalog=Snap;Integrated Security=True<"))
            ' Reloaded after the edit, so the start uses the changed file rather than a
            ' configuration loaded earlier.
            App.Configuration = App.Load()
            service.StartService()
            service.StopService()
            ' Loaded again after the stop, so the asserts see what was written out, not the object
            ' used during the run.
            Dim stored = App.Load()
            Assert.True(stored.ConfigurationDone)
            ' Arrays compare element by element, so one Equal checks all five fields; the boolean
            ' is compared as its ToString text.
            Assert.Equal({"127.0.0.1,14330", "CabineTRACK", "monitor", "monitor", "False"},
                         {stored.CabineTRACKServer, stored.CabineTRACKDatabase, stored.CabineTRACKUserId, stored.CabineTRACKPassword, stored.CabineTRACKIntegratedSecurity.ToString()})
            Assert.Equal({"snapshots", "Snap", "", "True"},
                         {stored.SnapshotServer, stored.SnapshotDatabase, stored.SnapshotUserId, stored.SnapshotIntegratedSecurity.ToString()})

            File.WriteAllText(settings, original.Replace("<SMTPHost>127.0.0.1<", "<SMTPHost>mail.invalid<"))
            App.Configuration = App.Load()
            service.StartService()
            service.StopService()
            Assert.Equal("127.0.0.1", App.Load().SMTPHost)
        Finally
            ' Restores the settings whatever the asserts did, since other tests start the service
            ' from the same file.
            File.WriteAllText(settings, original)
        End Try
    End Sub

End Class

''' <summary>
''' The started service with one client, connected at once: under Mono the host's listener can lose a client that
''' connects just as the host closes another client's session, so the tests of one client share this one.
''' </summary>
Public Class RunningService
    Implements IDisposable

    Public ReadOnly Service As New TestService()
    Public ReadOnly Client As MonitorClient

    Public Sub New()
        ' The service starts first, so the host is listening when the client opens.
        Service.StartService()
        Client = New MonitorClient()
        ' Opening explicitly makes the connection now, before any test creates another client.
        CType(Client.Service, ICommunicationObject).Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The client goes before the service, the reverse of the order in New.
        Client.Dispose()
        Service.StopService()
    End Sub
End Class

<Collection("hosts")>
Public Class MonitorServiceTests
    Implements IClassFixture(Of RunningService)

    Private ReadOnly Client As MonitorClient

    ''' <summary>
    ''' xUnit passes the one RunningService shared by all tests of this class.
    ''' </summary>
    Public Sub New(running As RunningService)
        Client = running.Client
    End Sub

    ''' <summary>
    ''' Goes through the shared AlarmManager, the same instance the subscription test expects the
    ''' running service to pass on to subscribers.
    ''' </summary>
    Private Shared Sub Raise(station As String)
        AlarmManager.GetInstance().LogAlarm(New AlarmObservation With {.AlarmTime = Date.Now, .Station = station, .AlarmType = AlarmObservation.ObservationType.Alarm})
    End Sub

    <Fact>
    Public Sub GetVersionReturnsTheAssemblyVersion()
        ' Compared as Version.ToString, so all four parts must match.
        Assert.Equal(GetType(CabineTRACKMonitorService).Assembly.GetName().Version.ToString(), Client.Service.GetVersion())
    End Sub

    <Fact>
    Public Sub SubscribersGetAlarmsUntilTheyUnsubscribeOrAreGone()
        ' GetValue returns Object, so the Count read from it below is resolved late-bound at run
        ' time.
        Dim clients = GetType(CabineTRACKMonitorService).GetField("_clients", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' Two clients besides the fixture's; neither is opened explicitly, so each opens on
        ' Subscribe.
        Using first As New MonitorClient(), second As New MonitorClient()
            first.Service.Subscribe()
            second.Service.Subscribe()
            Raise("W-1")
            ' Callbacks arrive asynchronously, so the test polls for both deliveries.
            Assert.True(Hosts.WaitFor(Function() first.Received("W-1") AndAlso second.Received("W-1")))
            first.Service.Unsubscribe()
            Raise("W-2")
            Assert.True(Hosts.WaitFor(Function() second.Received("W-2")))
            ' Checked once, after second has already received W-2 from the same raise.
            Assert.False(first.Received("W-2"))

            ' Every session's instance shares the one ping timer.
            Dim timer = GetType(CabineTRACKMonitorService).GetField("_timer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static)
            ' The flags find the field whether it is shared or per instance; Assert.Same requires
            ' the very same object from two separate instances.
            Assert.Same(timer.GetValue(New CabineTRACKMonitorService()), timer.GetValue(New CabineTRACKMonitorService()))

            ' Counted after first has unsubscribed and while second is still connected.
            Dim listed As Integer = clients.GetValue(Nothing).Count
            second.Dispose()
            Raise("W-3")
            ' Raising W-3 makes the service send to the aborted client, and the list must then
            ' shrink by exactly one.
            Assert.True(Hosts.WaitFor(Function() clients.GetValue(Nothing).Count = listed - 1))
        End Using
    End Sub

    <Fact>
    Public Sub GetAllActiveAlarmsReturnsTheStoredAlarms()
        ' Written straight to the table; AlarmType 2 must match the Alarm type, since the assert
        ' checks for it.
        Hosts.Sql("INSERT INTO AlarmObservation (AlarmTime, Station, AlarmType) VALUES (@p0, 'W-4', 2)", Date.Now)
        Assert.Contains(Client.Service.GetAllActiveAlarms(), Function(a) a.Station = "W-4" AndAlso a.AlarmType = AlarmObservation.ObservationType.Alarm)
    End Sub

    <Fact>
    Public Sub ClearAlarmByStationClearsThatStationOnly()
        For Each station In {"W-5", "W-6"}
            Hosts.Sql("INSERT INTO AlarmObservation (AlarmTime, Station, AlarmType) VALUES (@p0, @p1, 2)", Date.Now, station)
        Next
        ' Only the station and ClearedBy are set; the stored row must pick up ClearedBy and a
        ' clear time.
        Client.Service.ClearAlarmByStation(New AlarmObservation With {.Station = "W-5", .ClearedBy = "operator"})
        Assert.DoesNotContain(Client.Service.GetAllActiveAlarms(), Function(a) a.Station = "W-5")
        ' GetAlarmList still returns cleared rows, while GetAllActiveAlarms above no longer does.
        ' Single requires exactly one W-5 row in the shared database.
        Dim cleared = DBManager.GetAlarmList().Single(Function(a) a.Station = "W-5")
        Assert.True(cleared.Cleared)
        Assert.Equal("operator", cleared.ClearedBy)
        ' The clear time must lie within the last minute, so it was set by the call above.
        Assert.True(cleared.TimeCleared > Date.Now.AddMinutes(-1))
        ' W-6 must still have exactly one active alarm, and it must not be cleared.
        Assert.False(DBManager.GetStationActiveAlarms("W-6").Single().Cleared)
    End Sub

End Class
