''' <summary>The alarm path: AlarmManager's logging and de-dup, the re-notification and EmailManager's two levels.</summary>
<Collection("hosts")>
Public Class AlarmTests
    Implements IDisposable

    ''' <summary>
    ''' The single shared AlarmManager instance: every test here drives the same object, and Dispose
    ''' stops it after each test.
    ''' </summary>
    Private ReadOnly Manager As AlarmManager = AlarmManager.GetInstance()

    ''' <summary>
    ''' xUnit builds a new instance per test, so this runs before each one. It empties
    ''' AlarmObservation and sets the timeout, SMTP host, sender and both recipient lists that the
    ''' mail checks look for.
    ''' </summary>
    Public Sub New()
        Hosts.Sql("DELETE FROM AlarmObservation")
        App.Configuration.Level1AlarmTimeout = 30
        App.Configuration.SMTPHost = "127.0.0.1"
        App.Configuration.EmailFromAdrs = "monitor@localhost.local"
        App.Configuration.EmailLevel1Addresses = "level1@localhost.local"
        App.Configuration.EmailLevel2Addresses = "level2@localhost.local"
    End Sub

    Private Shared Function MailsTo(address As String, station As String) As Integer
        ' Counts captured mails whose text has the recipient header for the given address text and
        ' names the station, so one mail per station and level can be asserted.
        Return Hosts.Mails().Where(Function(m) m.Contains("X-RcptTo: " & address) AndAlso m.Contains("at station " & station)).Count()
    End Function

    Private Shared Function Stored(station As String, type As AlarmObservation.ObservationType) As Integer
        ' Counts the station's active alarms of one type, read back from the database.
        Return DBManager.GetStationActiveAlarms(station).Where(Function(a) a.AlarmType = type).Count()
    End Function

    <Fact>
    Public Sub LoggedAlarmIsStoredMailedAndRaised()
        Dim raised As New List(Of AlarmObservation)
        AddHandler Manager.StationAlarm, Sub(a) raised.Add(a)
        Manager.Start()
        Assert.True(Manager.LogAlarm(New AlarmObservation(GroupArea.All, "AL-1", "127.0.0.31", AlarmObservation.ObservationType.UnusualLowActivity, 1)))
        Assert.True(Hosts.WaitFor(Function() raised.Count = 1))
        ' The raised alarm carries the UniqueId of the single stored row, so storing happens
        ' before the event fires.
        Assert.Equal(DBManager.GetStationActiveAlarms("AL-1").Single().UniqueId, raised(0).UniqueId)
        Assert.True(Hosts.WaitFor(Function() MailsTo("level1@localhost.local", "AL-1") = 1))
    End Sub

    <Fact>
    Public Sub DuplicatesAreDroppedButHostAndEmergencyAlarmsAreNot()
        Manager.Start()
        For Each type In {AlarmObservation.ObservationType.Alarm, AlarmObservation.ObservationType.Alarm,
                          AlarmObservation.ObservationType.Host, AlarmObservation.ObservationType.Host,
                          AlarmObservation.ObservationType.Emergency, AlarmObservation.ObservationType.Emergency}
            ' Each type is logged twice for AL-2. The checks below expect the second Alarm to be
            ' dropped, while both Host and both Emergency entries are kept.
            Manager.LogAlarm(New AlarmObservation With {.AlarmTime = Date.Now, .Station = "AL-2", .AlarmType = type})
        Next
        Manager.LogAlarm(New AlarmObservation With {.AlarmTime = Date.Now, .Station = "AL-3", .AlarmType = AlarmObservation.ObservationType.Alarm})
        ' AL-3 is logged last, so waiting for its row gives the AL-2 entries time to be stored
        ' before their exact counts are checked.
        Assert.True(Hosts.WaitFor(Function() Stored("AL-3", AlarmObservation.ObservationType.Alarm) = 1))
        Assert.Equal(1, Stored("AL-2", AlarmObservation.ObservationType.Alarm))
        Assert.Equal(2, Stored("AL-2", AlarmObservation.ObservationType.Host))
        Assert.Equal(2, Stored("AL-2", AlarmObservation.ObservationType.Emergency))

        ' Once cleared, the station's alarm is logged anew.
        Manager.ClearActiveAlarmByStation(New AlarmObservation With {.Station = "AL-3", .ClearedBy = "operator"})
        Manager.LogAlarm(New AlarmObservation With {.AlarmTime = Date.Now, .Station = "AL-3", .AlarmType = AlarmObservation.ObservationType.Alarm})
        Assert.True(Hosts.WaitFor(Function() DBManager.GetStationActiveAlarms("AL-3").Any(Function(a) Not a.Cleared)))
    End Sub

    <Fact>
    Public Sub AgedAlarmsReadBackAreMailedToLevelTwo()
        ' A row already notified at level one and aged two hours against a Level1AlarmTimeout of
        ' 30. It is read in by Start rather than logged, and must be mailed to level two and
        ' flagged Level2Notified.
        Hosts.Sql("INSERT INTO AlarmObservation (AlarmTime, Station, AlarmType, Level1Notified) VALUES (@p0, 'AL-4', 2, 1)", Date.Now.AddHours(-2))
        Manager.Start()
        Assert.True(Hosts.WaitFor(Function() MailsTo("level2@localhost.local", "AL-4") = 1))
        Assert.True(Hosts.WaitFor(Function() DBManager.GetStationActiveAlarms("AL-4").Single().Level2Notified))
    End Sub

    <Fact>
    Public Sub EmptyAddressListIsLoggedAndMailGoesOn()
        Dim mailer = EmailManager.GetEmailManager()
        mailer.RegisterQueueForChanges()
        App.Configuration.EmailLevel1Addresses = ""
        mailer.EmailAlarm(New AlarmObservation With {.Station = "EM-1"})
        ' An empty level one list only produces an event log entry; the later calls show that
        ' mailing still works afterwards.
        Assert.True(Hosts.WaitFor(Function() Hosts.EventLogTexts().Any(Function(t) t.Contains("error occurred in the email manager"))))
        App.Configuration.EmailLevel1Addresses = "a@localhost.local,b@localhost.local"
        mailer.EmailAlarm(New AlarmObservation With {.Station = "EM-2"})
        ' An alarm already marked Level1Notified goes to the level two list instead.
        mailer.EmailAlarm(New AlarmObservation With {.Station = "EM-3", .Level1Notified = True})
        ' The comma-separated list yields one mail whose recipient header joins both addresses
        ' with a comma and a space.
        Assert.True(Hosts.WaitFor(Function() MailsTo("a@localhost.local, b@localhost.local", "EM-2") = 1))
        Assert.True(Hosts.WaitFor(Function() MailsTo("level2@localhost.local", "EM-3") = 1))
        mailer.UnregisterQueueForChanges()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the shared singleton after each test, because the tests call Start on the same
        ' instance.
        Manager.Stop(5000)
    End Sub

End Class
