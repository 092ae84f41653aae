<Collection("hosts")>
Public Class DBManagerTests

    <Fact>
    Public Sub StationsGroupTimesAndTagCountReadBack()
        Hosts.Sql("DELETE FROM ShareInfo")
        Hosts.Sql("INSERT INTO ShareInfo (StationName, StnIPAddress, AlarmNotificationsActive, GroupName, TagActivityMin, TagActivityMax, TagActivityTimePeriod) VALUES (@p0, @p1, @p2, @p3, 2, 9, 4)",
                  "DB-1", "127.0.0.21", True, "Shift")
        Hosts.Sql("INSERT INTO GroupTimeMaster (GroupName, StartTime, StopTime) VALUES (@p0, @p1, @p2)", "Shift", New TimeSpan(7, 0, 0), New TimeSpan(17, 30, 0))
        For Each minutes In {-30, -10, -300}
            Hosts.Sql("INSERT INTO ObservationTag (TagID, StationName, dtTimeAtCall) VALUES ('T', @p0, @p1)", "DB-1", Date.Now.AddMinutes(minutes))
        Next

        Dim station = DBManager.GetStationList().Single(Function(s) s.Name = "DB-1")
        Assert.Equal("127.0.0.21", station.IPAddress)
        Assert.True(station.AlarmNotificationsActive)
        Assert.Equal(9, station.TagActivityMax)
        Dim stopTime As TimeSpan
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
        alarm.UniqueId = DBManager.AddAlarmObservation(alarm)
        Assert.True(alarm.UniqueId > 0)
        Dim stored = DBManager.GetStationActiveAlarms("DB-2").Single()
        Assert.Equal(alarm.UniqueId, stored.UniqueId)
        Assert.Equal(AlarmObservation.ObservationType.Alarm, stored.AlarmType)

        stored.Level1Notified = True
        Assert.True(DBManager.UpdateAlarmObservation(stored))
        Assert.True(DBManager.GetStationActiveAlarms("DB-2").Single().Level1Notified)

        Dim clear As New AlarmObservation With {.Station = "DB-2", .Cleared = True, .TimeCleared = Date.Now, .ClearedBy = "tester"}
        Assert.True(DBManager.ClearAlarm(clear))
        Dim cleared = DBManager.GetActiveAlarms().Single(Function(a) a.Station = "DB-2")
        Assert.True(cleared.Cleared)
        Assert.Equal("tester", cleared.ClearedBy)
        Assert.False(DBManager.ClearAlarm(clear))
    End Sub

End Class
