Imports System.ServiceProcess

''' <summary>
''' The system manager as the service starts it, with the core stand-in: station events, duplicate tags, the
''' after-hours rule, the posting monitor, the purge and the activity monitor, over its first minute.
''' </summary>
<Collection("hosts")>
Public Class SystemManagerTests

    ''' <summary>
    ''' Filled by the StationAlarm handler on the manager's threads, so both the handler and
    ''' RaisedFor lock the list.
    ''' </summary>
    Private ReadOnly Raised As New List(Of AlarmObservation)

    Private Function RaisedFor(station As String, type As AlarmObservation.ObservationType) As AlarmObservation
        SyncLock Raised
            Return Raised.FirstOrDefault(Function(a) a.Station = station AndAlso a.AlarmType = type)
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads active alarms from the database rather than from the event, so it sees both when the
    ''' posting alarm is stored and when it is cleared.
    ''' </summary>
    Private Shared Function Stored(type As AlarmObservation.ObservationType) As AlarmObservation
        Return DBManager.GetActiveAlarms().FirstOrDefault(Function(a) a.AlarmType = type)
    End Function

    ''' <summary>
    ''' Every station joins group AllDay with activity bounds 1 to 3, and each tag is timed five
    ''' minutes back. So SM-A with 0 tags falls below the bounds, while SM-B with 2 tags lies within
    ''' them.
    ''' </summary>
    Private Shared Sub Station(name As String, ip As String, tags As Integer)
        Hosts.Sql("INSERT INTO ShareInfo (StationName, StnIPAddress, AlarmNotificationsActive, GroupName, TagActivityMin, TagActivityMax, TagActivityTimePeriod) VALUES (@p0, @p1, 1, 'AllDay', 1, 3, 4)", name, ip)
        For i = 1 To tags
            Hosts.Sql("INSERT INTO ObservationTag (TagID, StationName, dtTimeAtCall) VALUES ('T', @p0, @p1)", name, Date.Now.AddMinutes(-5))
        Next
    End Sub

    <Fact>
    Public Sub StartedManagerTurnsCoreEventsPostingAndActivityIntoAlarmsAndPurges()
        ' Clearing every table the manager reads means counts and FirstOrDefault see only this
        ' test's rows.
        For Each table In {"ShareInfo", "GroupTimeMaster", "ObservationTag", "MoveSpyTrack", "AlarmObservation", "EventLog", "TagObservationLog", "Alarms"}
            Hosts.Sql("DELETE FROM " & table)
        Next
        Hosts.SqlOn("Orion", "DELETE FROM tbl_Days")
        Hosts.SqlOn("Orion", "INSERT INTO tbl_Days (CalendarDate, DayOfTheWeek, WorkDay) VALUES (@p0, 1, 'True')", Date.Today)
        ' AllDay covers the whole day. Early stops one second after midnight, so any later time
        ' today is past its stop.
        Hosts.Sql("INSERT INTO GroupTimeMaster (GroupName, StartTime, StopTime) VALUES ('AllDay', '00:00:00', '23:59:59')")
        Hosts.Sql("INSERT INTO GroupTimeMaster (GroupName, StartTime, StopTime) VALUES ('Early', '00:00:00', '00:00:01')")
        Station("SM-A", "127.0.0.61", 0)
        Station("SM-B", "127.0.0.62", 2)
        ' The only posting row is two hours old, well past the PostingActivityTimeout set below,
        ' so the posting alarm is due.
        Hosts.Sql("INSERT INTO MoveSpyTrack (MoveSpyDate) VALUES (@p0)", Date.Now.AddHours(-2))
        ' Each log gets one row 40 days old and one a day old. With 30 purge days only the old row
        ' goes, leaving the counts of 1 checked later.
        For Each days In {-40, -1}
            Hosts.Sql("INSERT INTO EventLog (Timestamp) VALUES (@p0)", Date.Now.AddDays(days))
            Hosts.Sql("INSERT INTO TagObservationLog (Timestamp) VALUES (@p0)", Date.Now.AddDays(days))
            Hosts.Sql("INSERT INTO Alarms (TimeCleared) VALUES (@p0)", Date.Now.AddDays(days))
        Next
        With App.Configuration
            .CoreEndpointName = "127.0.0.1:7750"
            .CabineTRACKServer = "127.0.0.1,14330" : .CabineTRACKDatabase = "CabineTRACK"
            .CabineTRACKUserId = "monitor" : .CabineTRACKPassword = "monitor" : .CabineTRACKIntegratedSecurity = False
            .PostingActivityTimeout = 60
            .EventLogPurgeDays = 30 : .TagObservationLogPurgeDays = 30 : .AlarmsPugeDays = 30
            .SMTPHost = "127.0.0.1" : .EmailFromAdrs = "monitor@localhost.local"
            .EmailLevel1Addresses = "level1@localhost.local" : .EmailLevel2Addresses = "level2@localhost.local"
        End With
        Dim stations = Path.GetTempFileName()
        ' SM-B is listed in group Early, which together with its tag count keeps it free of
        ' alarms.
        File.WriteAllLines(stations, {"SM-A" & vbTab & "127.0.0.61" & vbTab & "Cabinet" & vbTab & "True" & vbTab & "True" & vbTab & "AllDay" & vbTab & "False",
                                      "SM-B" & vbTab & "127.0.0.62" & vbTab & "Cabinet" & vbTab & "True" & vbTab & "True" & vbTab & "Early" & vbTab & "True"})
        ' Started through Run, so its standard input takes commands such as "active SM-A".
        Dim core = Hosts.Run("mono", $"CoreStandIn.exe 7750 ""{stations}""")
        Hosts.WaitForPort(7750)
        Dim handler As StationAlarmDelegate = Sub(a)
                                                  SyncLock Raised
                                                      Raised.Add(a)
                                                  End SyncLock
                                              End Sub
        ' Added before Start, so alarms raised right after the start are caught; it is removed in
        ' Finally because the event is shared.
        AddHandler SystemManager.StationAlarm, handler
        Dim manager = SystemManager.GetInstance()
        manager.Start()
        Try
            ' A station that went active raises its activity alarm once the manager has connected to the core.
            Assert.True(Hosts.WaitFor(Function()
                                          core.StandardInput.WriteLine("active SM-A")
                                          Return Hosts.WaitFor(Function() RaisedFor("SM-A", AlarmObservation.ObservationType.ActivityOutOfRange) IsNot Nothing, 1)
                                      End Function), "connected")
            core.StandardInput.WriteLine("added SM-B")
            core.StandardInput.WriteLine("duptag SM-A 4711")
            ' When no alarm exists yet, ?. gives Nothing, the comparison is not True and polling
            ' goes on.
            Assert.True(Hosts.WaitFor(Function() RaisedFor("SM-A", AlarmObservation.ObservationType.DuplicateTagAttempted)?.Tag = "4711"), "duplicate tag")

            ' The posting monitor raises its alarm, and clears it once posting is recent again.
            Assert.True(Hosts.WaitFor(Function() Stored(AlarmObservation.ObservationType.Posting_ActivityTimeoutManual) IsNot Nothing, 40), "posting alarm")
            ' A fresh posting row makes posting recent again, so the monitor's next check must
            ' clear the stored alarm.
            Hosts.Sql("INSERT INTO MoveSpyTrack (MoveSpyDate) VALUES (@p0)", Date.Now)
            Assert.True(Hosts.WaitFor(Function() Stored(AlarmObservation.ObservationType.Posting_ActivityTimeoutManual) Is Nothing, 40), "posting cleared")

            ' A minute after the start the purge and the activity check have run.
            Assert.True(Hosts.WaitFor(Function() RaisedFor("SM-A", AlarmObservation.ObservationType.UnusualLowActivity) IsNot Nothing, 40), "low activity")
            ' Only EventLog is polled; the other two counts are read once, right after it.
            Assert.True(Hosts.WaitFor(Function() CInt(Hosts.Sql("SELECT COUNT(*) FROM EventLog")) = 1, 30), "purge")
            Assert.Equal(1, CInt(Hosts.Sql("SELECT COUNT(*) FROM TagObservationLog")))
            Assert.Equal(1, CInt(Hosts.Sql("SELECT COUNT(*) FROM Alarms")))
            ' SM-B is inside its bounds, and after its group's stop time on a work day it is not monitored.
            Assert.DoesNotContain(Raised.ToList(), Function(a) a.Station = "SM-B")

            ' Killing the core process ends its connection, and the manager's private service
            ' monitor must then report Stopped; its Status is read late-bound.
            core.Kill()
            Dim monitor = GetType(SystemManager).GetField("mCoreSvcMonitor", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Assert.True(Hosts.WaitFor(Function() monitor.GetValue(manager).Status = ServiceControllerStatus.Stopped), "core stopped")
        Finally
            ' In Finally, so a failed assert does not leave the singleton's threads running into
            ' later tests. The core is killed only if it is still running, since it may already
            ' have been killed above.
            manager.Stop(10000)
            RemoveHandler SystemManager.StationAlarm, handler
            If Not core.HasExited Then core.Kill()
        End Try
    End Sub

End Class
