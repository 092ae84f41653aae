Imports RenleTro

''' <summary>The rules the jobs rest on: digests, group time ranges, the managers' thread and queue.</summary>
<Collection("hosts")>
Public Class RulesTests

    ''' <summary>
    ''' The expected strings are Base64 text, so a digest of n bytes gives 4·ceil(n/3) characters:
    ''' MD5's 16 bytes give 24, SHA-256's 32 bytes give 44. A change of text encoding or output
    ''' format breaks all eleven asserts.
    ''' </summary>
    <Fact>
    Public Sub SecurityDigestsAreTheBase64DigestsOfTheInput()
        Assert.Equal("6jGD9dojgvOvpOKViysTBg==", Security.EncryptStringMD5("CabineTRACK"))
        Assert.Equal("cDRT4kvVv3u1RA8ExH7PV/JLj68=", Security.EncryptStringSHA1("CabineTRACK"))
        Assert.Equal("ThbL6/oBSk6sCYNl2wItAKGvD2KgnOCKwJKDpuCJrIA=", Security.EncryptStringSHA256("CabineTRACK"))
        Assert.Equal("U5fxeYGcUJSMFyhP4KzwcMOjsFvlisLLwetK4GQXJ2d3Cff97s0bwExeSb8Akkkk", Security.EncryptStringSHA384("CabineTRACK"))
        Assert.Equal("/9He65ASbQcJoK9+2B4cqS7BKbxVPPEcVkNH6DB97zUAWJfTeJaD0d248Fz5ZKlYXXLeQtdDQkNRdOO38pgzhw==", Security.EncryptStringSHA512("CabineTRACK"))
        ' The keyed variants take the key as the second argument; the input is the same as above,
        ' so only the keyed construction differs.
        Assert.Equal("H0Bi0zBNpXJeveD3mirgzA==", Security.EncryptStringHMACMD5("CabineTRACK", "pepper"))
        Assert.Equal("sIP1EwQalzMykUgkQmr3g8GDNBM=", Security.EncryptStringHMACSHA1("CabineTRACK", "pepper"))
        Assert.Equal("MMCvEJEYY3hcPcB8HvvGUk9gj0Z82BVNR9rOfs/g1Qk=", Security.EncryptStringHMACSHA256("CabineTRACK", "pepper"))
        Assert.Equal("vo9naEmzCivzlDY8zTp2z+YeM8XfFLvsyu2WyhFYPLKf3/w3akd4xCRUHrku7z6x", Security.EncryptStringHMACSHA384("CabineTRACK", "pepper"))
        Assert.Equal("vkGnfaCjdOgDGKrfMWQESGk575yNgeIbluRX0sXKMFFToe3m16q1ByhkMCDXJgjTKQKJUIasvELuoSdm4snZcg==", Security.EncryptStringHMACSHA512("CabineTRACK", "pepper"))
        Assert.Equal("hZkmEe85aGTLprN5OXA2uTyjKGU=", Security.EncryptStringHMACRIPEMD160("CabineTRACK", "pepper"))
    End Sub

    ''' <summary>
    ''' Builds an entry from whole hours on the clock, so Period(7, 12) runs from 07:00 to 12:00 and
    ''' 22 means 22:00.
    ''' </summary>
    Private Shared Function Period(start As Integer, [stop] As Integer) As DBManager.TimeMaster
        Return New DBManager.TimeMaster With {.StartTime = TimeSpan.FromHours(start), .StopTime = TimeSpan.FromHours([stop])}
    End Function

    <Fact>
    Public Sub GroupTimeRangesFollowTheirEntries()
        Dim day = Date.Today
        Dim entry = Period(7, 12)
        ' IsTimeIncluded gives -1 before the start, 0 inside and 1 after the stop. 12:00 yields 0,
        ' so the stop time itself counts as inside.
        Assert.Equal(-1, entry.IsTimeIncluded(day.AddHours(6)))
        Assert.Equal(0, entry.IsTimeIncluded(day.AddHours(12)))
        Assert.Equal(1, entry.IsTimeIncluded(day.AddHours(13)))

        ' The 07–12 entry is added after the 13–17 one, so these checks cover entries that arrive
        ' out of time order.
        Dim group As New DBManager.GroupTime("Shift", Period(13, 17))
        group.AddTimeMaster(entry)
        ' 09:00 to 15:00 lies within the group's overall span of 07:00–17:00 and can be tracked. A
        ' window from 06:00 begins before the earliest start and is refused.
        Assert.True(group.CanBeTracked(day.AddHours(9), day.AddHours(15)))
        Assert.False(group.CanBeTracked(day.AddHours(6), day.AddHours(15)))

        ' Inside one entry the window stays as it is; a window outside the group cannot be tracked.
        Dim start = day.AddHours(8), finish = day.AddHours(11)
        ' The window's start is passed ByRef and may be moved, so it is kept in a variable
        ' wherever the adjusted value is read back.
        Assert.True(group.ComputeActiveRange(start, finish))
        Assert.Equal(day.AddHours(8), start)
        Assert.False(group.ComputeActiveRange(day.AddHours(5), day.AddHours(9)))
        ' A window inside the break between two entries cannot be tracked; one across it starts earlier by the break.
        Assert.False(group.ComputeActiveRange(day.AddHours(12.25), day.AddHours(12.75)))
        start = day.AddHours(11)
        ' 11:00 to 14:00 crosses the one-hour break from 12:00 to 13:00, so start moves back by
        ' that hour, from 11:00 to 10:00.
        Assert.True(group.ComputeActiveRange(start, day.AddHours(14)))
        Assert.Equal(day.AddHours(10), start)

        ' An entry whose stop equals its start spans midnight and never lowers the overall start.
        Dim spanning = Period(22, 22)
        Dim night As New DBManager.GroupTime("Night", spanning)
        night.AddTimeMaster(Period(9, 20))
        Assert.True(spanning.SpansMidnight)
        ' With the spanning entry left out of the overall start, 09:00 from the 9–20 entry is the
        ' earliest trackable time, so a window from 08:00 is refused.
        Assert.True(night.CanBeTracked(day.AddHours(9), day.AddHours(22)))
        Assert.False(night.CanBeTracked(day.AddHours(8), day.AddHours(22)))
    End Sub

    <Fact>
    Public Sub NzAndDateWithAnotherTime()
        ' The date part comes from the first argument and the time of day from the TimeSpan, so
        ' 08:15 becomes 17:30 on the same day.
        Assert.Equal(New Date(2026, 3, 4, 17, 30, 0), Modules.TimeGlobs.MakeCurrentDateWithAnotherTime(New Date(2026, 3, 4, 8, 15, 0), New TimeSpan(17, 30, 0)))
        ' The fallback is returned for both DBNull.Value and Nothing; any other value is returned
        ' as it is.
        Assert.Equal(5, Utils.Nz(DBNull.Value, 5))
        Assert.Equal(5, Utils.Nz(Nothing, 5))
        Assert.Equal(3, Utils.Nz(3, 5))
    End Sub

    <Fact>
    Public Sub ManagerStartedAndStoppedEndsItsThread()
        Dim manager As New DatabasePurgeManager()
        manager.Start()
        ' The pause lets the manager's thread get going, so Stop ends a running thread rather than
        ' one still starting.
        Thread.Sleep(300)
        Dim watch = Stopwatch.StartNew()
        ' Stop(5000) must report that the thread ended within its timeout, and the stopwatch then
        ' requires that this took under 3 seconds.
        Assert.True(manager.Stop(5000))
        Assert.True(watch.ElapsedMilliseconds < 3000)
    End Sub

    <Fact>
    Public Sub AlarmQueueRefusesAlarmsPastItsCapacity()
        ' A manager of its own rather than the GetInstance one, so no other test's alarms count
        ' against its queue.
        Dim manager As New AlarmManager()
        Dim alarm As New AlarmObservation With {.Station = "Q"}
        ' The same object is queued 1000 times and every attempt is accepted. Then the 1001st is
        ' refused, which fixes the capacity at 1000.
        For i = 1 To 1000
            Assert.True(manager.LogAlarm(alarm))
        Next
        Assert.False(manager.LogAlarm(alarm))
    End Sub

    <Fact>
    Public Sub InstallerRunsUnderInstallUtil()
        ' Output is redirected so the installer's messages can be searched. The exit code alone is
        ' not enough: the output must also name OnCommitted.
        Dim install = Hosts.Run("mono", "/usr/lib/mono/4.5/installutil.exe CabineTRACKHostMonitorService.exe", True)
        Assert.True(install.WaitForExit(60000))
        Assert.Equal(0, install.ExitCode)
        Assert.Contains("OnCommitted", install.StandardOutput.ReadToEnd())
    End Sub

End Class
