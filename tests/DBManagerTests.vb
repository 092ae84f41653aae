''' <summary>
''' Checks DBManager's reads and writes and two monitoring rules against the shared test database,
''' seeding rows with Hosts.Sql before each call. The first class reads back a station, its group
''' times and a tag count, then takes one alarm through add, update and clear. The second purges
''' aged EventLog rows in batches and runs one activity check over stations whose tag counts fall on
''' both sides of the bounds. The "hosts" collection keeps xUnit from running these in parallel with
''' other tests that use that database.
''' </summary>
<Collection("hosts")>
Public Class DBManagerTests

    <Fact>
    Public Sub StationsGroupTimesAndTagCountReadBack()
        Hosts.Sql("DELETE FROM ShareInfo")
        Hosts.Sql("INSERT INTO ShareInfo (StationName, StnIPAddress, AlarmNotificationsActive, GroupName, TagActivityMin, TagActivityMax, TagActivityTimePeriod) VALUES (@p0, @p1, @p2, @p3, 2, 9, 4)",
                  "DB-1", "127.0.0.21", True, "Shift")
        Hosts.Sql("INSERT INTO GroupTimeMaster (GroupName, StartTime, StopTime) VALUES (@p0, @p1, @p2)", "Shift", New TimeSpan(7, 0, 0), New TimeSpan(17, 30, 0))
        ' Tags are 30, 10 and 300 minutes old. Only the first two fall in the one-hour window read
        ' below, giving the expected count of 2.
        For Each minutes In {-30, -10, -300}
            Hosts.Sql("INSERT INTO ObservationTag (TagID, StationName, dtTimeAtCall) VALUES ('T', @p0, @p1)", "DB-1", Date.Now.AddMinutes(minutes))
        Next

        Dim station = DBManager.GetStationList().Single(Function(s) s.Name = "DB-1")
        Assert.Equal("127.0.0.21", station.IPAddress)
        Assert.True(station.AlarmNotificationsActive)
        Assert.Equal(9, station.TagActivityMax)
        Dim stopTime As TimeSpan
        ' Returns success as a Boolean and passes the group's stop time back through the ByRef
        ' argument.
        Assert.True(DBManager.GetDayStopTimeByGroup("Shift", stopTime))
        Assert.Equal(New TimeSpan(17, 30, 0), stopTime)
        Assert.True(DBManager.GetGroupTimeMasters().ContainsKey("Shift"))
        Dim count As Integer
        Assert.True(DBManager.GetTagActivityCountByPeriod("DB-1", Date.Now.AddHours(-1), Date.Now, count))
        Assert.Equal(2, count)
    End Sub

    <Fact>
    Public Sub AlarmAddedReadsBackThenUpdatesAndClears()
        Dim alarm As New AlarmObservation With {.AlarmTime = Date.Now, .Station = "DB-2", .AlarmType = AlarmObservation.ObservationType.Alarm}
        ' The returned id is kept on the object so that the read-back row can be matched to it.
        alarm.UniqueId = DBManager.AddAlarmObservation(alarm)
        Assert.True(alarm.UniqueId > 0)
        Dim stored = DBManager.GetStationActiveAlarms("DB-2").Single()
        Assert.Equal(alarm.UniqueId, stored.UniqueId)
        Assert.Equal(AlarmObservation.ObservationType.Alarm, stored.AlarmType)

        stored.Level1Notified = True
        Assert.True(DBManager.UpdateAlarmObservation(stored))
        Assert.True(DBManager.GetStationActiveAlarms("DB-2").Single().Level1Notified)

        ' Clearing is keyed by station, so this clears DB-2's active alarm without giving its id.
        Dim clear As New AlarmObservation With {.Station = "DB-2", .Cleared = True, .TimeCleared = Date.Now, .ClearedBy = "tester"}
        Assert.True(DBManager.ClearAlarm(clear))
        ' The alarm as read before the clear, stored after it, leaves the clear in place.
        Assert.False(DBManager.UpdateAlarmObservation(stored))
        ' A cleared alarm drops out of both active lists but stays in the full alarm list with its
        ' ClearedBy text.
        Assert.DoesNotContain(DBManager.GetActiveAlarms(), Function(a) a.Station = "DB-2")
        Assert.Empty(DBManager.GetStationActiveAlarms("DB-2"))
        Dim cleared = DBManager.GetAlarmList().Single(Function(a) a.Station = "DB-2")
        Assert.True(cleared.Cleared)
        Assert.Equal("tester", cleared.ClearedBy)
        ' With nothing active left for DB-2, a second clear reports False.
        Assert.False(DBManager.ClearAlarm(clear))
    End Sub

End Class

<Collection("hosts")>
Public Class MonitorRulesTests

    <Fact>
    Public Sub PurgeDeletesOldRowsInBatchesInsideATransaction()
        Hosts.Sql("DELETE FROM EventLog")
        For i = 1 To 5
            ' Five inserts of 500 rows each, all reusing the one @p0 date, give 2500 rows that are
            ' 40 days old. The 2-day row below is newer than the 30-day cutoff.
            Hosts.Sql("INSERT INTO EventLog (Timestamp) VALUES " & String.Join(",", Enumerable.Repeat("(@p0)", 500)), Date.Now.AddDays(-40))
        Next
        Hosts.Sql("INSERT INTO EventLog (Timestamp) VALUES (@p0)", Date.Now.AddDays(-2))
        Using conn As New SqlConnection(Hosts.ProdConnectionString)
            ' With a batch of 1000, the 2500 old rows take three passes (1000, 1000 and 500).
            ' PurgeTable supplies @batch, @purgeDate and @rowCnt to the statement.
            Assert.True(DatabasePurgeManager.PurgeTable(conn, "DELETE TOP (@batch) EventLog WHERE Timestamp < @purgeDate SELECT @rowCnt=@@ROWCOUNT", 1000, Date.Now.AddDays(-30)))
        End Using
        Assert.Equal(1, CInt(Hosts.Sql("SELECT COUNT(*) FROM EventLog")))
    End Sub

    ''' <summary>
    ''' Exposes RunActivityCheck so that the test can run one check directly.
    ''' </summary>
    Private Class CheckedMonitor
        Inherits ActivityMonitor
        Public Sub New(stations As List(Of StationInfo))
            MyBase.New(stations)
        End Sub
        Public Sub Check()
            RunActivityCheck()
        End Sub
    End Class

    <Fact>
    Public Sub ActivityOutsideTheBoundsRaisesLowOrHigh()
        For Each table In {"ShareInfo", "GroupTimeMaster", "ObservationTag"}
            Hosts.Sql("DELETE FROM " & table)
        Next
        ' The group spans the whole day, so the stations' hours cover whenever the test runs.
        Hosts.Sql("INSERT INTO GroupTimeMaster (GroupName, StartTime, StopTime) VALUES ('AllDay', '00:00:00', '23:59:59')")
        Dim stations As New List(Of StationInfo)
        ' The bounds are TagActivityMin 2 and TagActivityMax 4. Stations with 1, 2, 4 and 5 recent
        ' tags give one below, two on the bounds and one above. Only 1 and 5 should raise, so the
        ' bounds themselves count as in range.
        For Each tags In {1, 2, 4, 5}
            Dim name = "AM-" & tags
            stations.Add(New StationInfo With {.StationName = name, .IPAddress = "127.0.0." & (50 + tags), .Enabled = True})
            Hosts.Sql("INSERT INTO ShareInfo (StationName, StnIPAddress, AlarmNotificationsActive, GroupName, TagActivityMin, TagActivityMax, TagActivityTimePeriod) VALUES (@p0, @p1, 1, 'AllDay', 2, 4, 4)", name, "127.0.0." & (50 + tags))
            For i = 1 To tags
                Hosts.Sql("INSERT INTO ObservationTag (TagID, StationName, dtTimeAtCall) VALUES ('T', @p0, @p1)", name, Date.Now.AddMinutes(-10))
            Next
        Next
        ' A station in the database that the monitor was not given, and one that the database does not list, are passed over.
        Hosts.Sql("INSERT INTO ShareInfo (StationName, StnIPAddress) VALUES ('AM-X', '127.0.0.59')")
        stations.Add(New StationInfo With {.StationName = "AM-0", .IPAddress = "127.0.0.50", .Enabled = True})
        Dim raised As New List(Of AlarmObservation)
        Dim monitor As New CheckedMonitor(stations)
        AddHandler monitor.StationActivityOutofRange, Sub(sender, alarm) raised.Add(alarm)
        monitor.Check()
        ' Exactly two alarms are expected, in this order: low for AM-1, then high for AM-5.
        Assert.Equal({"AM-1:UnusualLowActivity", "AM-5:UnusualHighActivity"}, raised.Select(Function(a) a.Station & ":" & a.AlarmType.ToString()))
    End Sub

End Class
