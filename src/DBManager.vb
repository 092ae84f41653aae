' Reads monitoring settings and alarm records from SQL Server and writes alarm changes back, using
' three connection strings from application settings. Group time entries load into GroupTime
' objects keyed by group name, and each GroupTime keeps its entries sorted by start and tracks one
' overall working span. A Station that has been given its group's GroupTime through AddGroupTime
' can turn its tag-activity period into a window ending now, then fit that window to the group's
' working entries. Each public shared method opens its own connection per call, logs any exception
' and returns its default or partial result instead of throwing.
Imports System.Data.SqlClient
Imports RenleTro
Imports CabineTRACKHostLibrary

Public Class DBManager
    ''' <summary>
    ''' Holds the working time entries of one group plus the earliest start and latest stop among
    ''' them, which CanBeTracked checks first before ComputeActiveRange walks the entries.
    ''' </summary>
    Public Class GroupTime
        Public GroupName As String
        Private _TimeMasters As List(Of TimeMaster)
        ''' <summary>
        ''' Starts at MaxValue so the first qualifying entry replaces it; with no entries
        ''' CanBeTracked returns False for every time.
        ''' </summary>
        Private _OverallStartTime As TimeSpan = TimeSpan.MaxValue
        ''' <summary>
        ''' Starts at MinValue so the first entry's stop replaces it.
        ''' </summary>
        Private _OverallStopTime As TimeSpan = TimeSpan.MinValue

        Public Sub New(ByVal GroupName As String)
            Me.GroupName = GroupName

            Me._TimeMasters = New List(Of TimeMaster)
        End Sub
        Public Sub New(ByVal GroupName As String, ByVal Tm As TimeMaster)
            Me.New(GroupName)
            Me.AddTimeMaster(Tm)
        End Sub

        Public Sub AddTimeMaster(ByVal Tm As TimeMaster)
            ' An entry whose stop equals its start, such as 22:00 to 22:00, is flagged as spanning
            ' midnight. It does not lower the overall start, but its stop can still raise the
            ' overall stop.
            If Tm.StopTime.CompareTo(Tm.StartTime) = 0 Then Tm.SpansMidnight = True

            If Not (Tm.SpansMidnight) AndAlso Me._OverallStartTime.CompareTo(Tm.StartTime) > 0 Then
                Me._OverallStartTime = Tm.StartTime
            End If

            If Me._OverallStopTime.CompareTo(Tm.StopTime) < 0 Then
                Me._OverallStopTime = Tm.StopTime
            End If

            Me._TimeMasters.Add(Tm)
            ' Re-sorting after every add keeps entries in start order, which ComputeActiveRange
            ' needs so that index i - 1 is the entry just before a gap.
            Me._TimeMasters.Sort()
        End Sub
        Public Function CanBeTracked(ByVal StartTime As DateTime, ByVal StopTime As DateTime) As Boolean
            ' Only the time of day is compared, so dates are ignored and both ends are inclusive.
            ' With an overall span of 08:00 to 17:00, a window from 07:30 to 09:00 returns False.
            Return (StartTime.TimeOfDay >= Me._OverallStartTime And StartTime.TimeOfDay <= Me._OverallStopTime) AndAlso (StopTime.TimeOfDay >= Me._OverallStartTime And StopTime.TimeOfDay <= Me._OverallStopTime)
        End Function
        ''' <summary>
        ''' Fits StartTime to the group's working entries and reports whether the window can be
        ''' monitored at all. A window with both ends in one break between entries cannot be; one whose
        ''' stop falls in a later entry than its start starts earlier by the time between the two
        ''' entries. StartTime is ByRef, so the caller sees any shifted start. StopTime is never changed.
        ''' </summary>
        Public Function ComputeActiveRange(ByRef StartTime As DateTime, ByRef StopTime As DateTime) As Boolean
            ' Indexes are held as Double with -1 meaning not found yet, so the loop can tell which
            ' ends are still unsettled.
            Dim TmStart As Double = -1
            Dim TmStop As Double = -1

            If Not (Me.CanBeTracked(StartTime, StopTime)) Then Return False

            For i As Integer = 0 To (Me._TimeMasters.Count - 1)
                ' Each end is settled by the first entry that returns 0 (inside it) or -1 (in the
                ' gap before it, which gives the preceding entry's index). A result of 1 means the
                ' time is after this entry, so the index stays unset and the walk moves on.
                If TmStart < 0 Then
                    Select Case Me._TimeMasters(i).IsTimeIncluded(StartTime)
                        Case 0
                            TmStart = i
                        Case -1
                            TmStart = i - 1
                    End Select
                End If
                If TmStop < 0 Then
                    Select Case Me._TimeMasters(i).IsTimeIncluded(StopTime)
                        Case 0
                            TmStop = i
                        Case -1
                            TmStop = i - 1
                    End Select
                End If
            Next

            ' With equal indexes, both ends are either in the same entry or both in the gap after
            ' it. With entries 08:00-12:00 and 13:00-17:00, a start of 12:10 and a stop of 12:50
            ' both give index 0, but neither is included, so the result is False.
            If TmStart = TmStop Then
                If (Me._TimeMasters(CInt(TmStart)).IsTimeIncluded(StartTime) = 0 OrElse Me._TimeMasters(CInt(TmStop)).IsTimeIncluded(StopTime) = 0) Then
                    Return True
                Else
                    Return False
                End If
            Else
                If TmStop Mod 1 <> 0 Then
                    StartTime = Modules.TimeGlobs.MakeCurrentDateWithAnotherTime(StartTime, Modules.TimeGlobs.MakeCurrentDateWithAnotherTime(StopTime, Me._TimeMasters(CInt(TmStop)).StopTime).TimeOfDay)
                Else
                    ' With entries 08:00-12:00 and 13:00-17:00, a start of 11:00 gives index 0 and
                    ' a stop of 14:00 gives index 1. The gap is 13:00 minus 12:00, which is one
                    ' hour, so the start's time of day becomes 10:00. The window then holds three
                    ' working hours, the same length as the raw window.
                    StartTime = Modules.TimeGlobs.MakeCurrentDateWithAnotherTime(StartTime, StartTime.TimeOfDay.Subtract(Me._TimeMasters(CInt(TmStop)).StartTime.Subtract(Me._TimeMasters(CInt(TmStart)).StopTime)))
                End If
            End If

            Return True
        End Function
    End Class
    ''' <summary>
    ''' One working entry of a group, stored as a start and a stop time of day, and ordered by start
    ''' so GroupTime can sort its list.
    ''' </summary>
    Public Class TimeMaster
        Implements IComparable(Of TimeMaster)
        Public UniqueID As Integer
        Public GroupName As String
        Public StartTime As TimeSpan
        Public StopTime As TimeSpan
        Public SpansMidnight As Boolean = False

        ''' <summary>
        ''' Only StartTime is compared, so two entries with equal starts compare as equal and their
        ''' relative order after List.Sort is not fixed.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal other As TimeMaster) As Integer Implements IComparable(Of TimeMaster).CompareTo
            Return Me.StartTime.CompareTo(other.StartTime)
        End Function
        ''' <summary>
        ''' Returns -1 before the start, 0 from start to stop inclusive, and 1 after the stop, using
        ''' only the time of day. For an entry whose start equals its stop, only that exact time
        ''' returns 0.
        ''' </summary>
        Public Function IsTimeIncluded(ByVal Time As DateTime) As Integer
            If Time.TimeOfDay < Me.StartTime Then
                Return -1
            ElseIf Time.TimeOfDay <= Me.StopTime Then
                Return 0
            Else
                Return 1
            End If
        End Function
    End Class
    ''' <summary>
    ''' One ShareInfo row holding the station's alarm and tag-activity settings, plus the GroupTime
    ''' attached later through AddGroupTime.
    ''' </summary>
    Public Class Station
        Public Name As String
        Public Description As String
        Public IPAddress As String
        Public StationAlias As String
        Public AlarmNotificationsActive As Boolean
        Public DoNotMonitorAfterHours As Boolean
        Public GroupName As String
        Public TagActivityMin As Integer
        Public TagActivityMax As Integer
        Public TagActivityTimePeriod As Integer
        Public Level1EmailGroup As String
        Public Level2EmailGroup As String

        ''' <summary>
        ''' Stays Nothing until AddGroupTime is called, and GetMonitorRange dereferences it, so the
        ''' group time must be attached first.
        ''' </summary>
        Private _GrpTime As GroupTime = Nothing

        Public Sub AddGroupTime(ByVal GrpTime As GroupTime)
            Me._GrpTime = GrpTime
        End Sub
        ''' <summary>
        ''' The window ends now and reaches back TagActivityTimePeriod hours; with a period of 4 and
        ''' a current time of 15:00 it starts at 11:00. The group then fits it, which may move the
        ''' start earlier, and False means the window cannot be monitored.
        ''' </summary>
        Public Function GetMonitorRange(ByRef StartTime As DateTime, ByRef StopTime As DateTime) As Boolean
            StopTime = Modules.TimeGlobs.CDTNow

            StartTime = StopTime.AddHours(-Me.TagActivityTimePeriod)

            Return Me._GrpTime.ComputeActiveRange(StartTime, StopTime)
        End Function
        Public Function MonitorTagActivity() As Boolean
            If Me.AlarmNotificationsActive Then
                ' Notifications also need a group name, a positive maximum and a positive period;
                ' if any of these is missing, the station is skipped.
                If (String.IsNullOrEmpty(Me.GroupName) OrElse Me.TagActivityMax <= 0) OrElse (Me.TagActivityTimePeriod <= 0) Then Return False
                Return True
            Else
                'Do Not Monitor this stations
                Return False
            End If
        End Function
        ''' <summary>
        ''' When DoNotMonitorAfterHours is True, no Return runs, so the function returns the Boolean
        ''' default of False.
        ''' </summary>
        Public Function MonitorStatus() As Boolean
            If Me.DoNotMonitorAfterHours = False Then
                'check work hours
                Return True
            End If
        End Function
    End Class
    ''' <summary>
    ''' Runs the stored procedure for one station and window. The count is passed out through
    ''' ActivityCount, and the function returns True only when a count of zero or more came back.
    ''' </summary>
    Public Shared Function GetTagActivityCountByPeriod(ByVal StationName As String, ByVal StartTime As Date, ByVal StopTime As Date, ByRef ActivityCount As Integer) As Boolean
        ActivityCount = -1
        Dim bResult As Boolean = False
        Try
            Using myConn As New SqlConnection(My.Settings.ProdConnectionString)
                myConn.Open()

                Using cmd As New SqlCommand("GetTagActivityCountByTimePeriod", myConn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@sName", StationName)
                    cmd.Parameters.AddWithValue("@dtStart", StartTime)
                    cmd.Parameters.AddWithValue("@dtStop", StopTime)
                    ' Query failures are logged here and return False. Connection errors reach
                    ' the outer handler.
                    Try
                        ' A null scalar becomes -1, so a count of 0 still succeeds while a null
                        ' result gives False.
                        ActivityCount = Utils.Nz(cmd.ExecuteScalar, -1)
                        bResult = (ActivityCount > -1)
                    Catch ex As Exception
                        Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
                        bResult = False
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
        End Try

        Return bResult
    End Function
    ''' <summary>
    ''' Looks up a group's stop time and returns True only when a non-null value above
    ''' TimeSpan.MinValue was read.
    ''' </summary>
    Public Shared Function GetDayStopTimeByGroup(ByVal GroupName As String, ByRef StopTime As TimeSpan) As Boolean
        StopTime = TimeSpan.MinValue
        Try
            Using myConn As New SqlConnection(My.Settings.ProdConnectionString)
                myConn.Open()

                'load group type master
                Using cmd As New SqlCommand("SELECT StopTime FROM GroupTimeMaster WHERE (GroupName = @GroupName)", myConn)
                    cmd.Parameters.AddWithValue("@GroupName", GroupName)
                    ' ExecuteScalar takes the first column of the first row. When a group has
                    ' several entries, which stop comes back depends on the row order from the
                    ' server.
                    StopTime = Utils.Nz(cmd.ExecuteScalar, TimeSpan.MinValue)
                End Using
            End Using
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
        End Try

        Return (StopTime > TimeSpan.MinValue)
    End Function
    ''' <summary>
    ''' Builds one Station per ShareInfo row with null columns turned into empty, False or 0. On an
    ''' error, it returns the stations read so far. No GroupTime is attached here.
    ''' </summary>
    Public Shared Function GetStationList() As List(Of Station)
        Dim retval As New List(Of Station)
        Try
            Using myConn As New SqlConnection(My.Settings.ProdConnectionString)
                myConn.Open()

                Using cmd As New SqlCommand("SELECT * FROM ShareInfo", myConn)
                    Using dr = cmd.ExecuteReader
                        Do While dr.Read
                            Dim SIdb As New Station
                            With SIdb
                                .Name = Utils.Nz(dr.Item("StationName"), "")
                                .Description = Utils.Nz(dr.Item("Description"), "")
                                .IPAddress = Utils.Nz(dr.Item("StnIPAddress"), "")
                                .StationAlias = Utils.Nz(dr.Item("StationAlias"), "")
                                .AlarmNotificationsActive = Utils.Nz(dr.Item("AlarmNotificationsActive"), False)
                                .DoNotMonitorAfterHours = Utils.Nz(dr.Item("DoNotMonitorAfterHours"), False)
                                .GroupName = Utils.Nz(dr.Item("GroupName"), "")
                                .TagActivityMin = Utils.Nz(dr.Item("TagActivityMin"), 0)
                                .TagActivityMax = Utils.Nz(dr.Item("TagActivityMax"), 0)
                                .TagActivityTimePeriod = Utils.Nz(dr.Item("TagActivityTimePeriod"), 0)
                            End With
                            retval.Add(SIdb)
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
        End Try

        Return retval
    End Function
    ''' <summary>
    ''' Groups every GroupTimeMaster row by group name into a GroupTime, so each group's entries are
    ''' collected, flagged and sorted by AddTimeMaster.
    ''' </summary>
    Public Shared Function GetGroupTimeMasters() As SortedList(Of String, GroupTime)
        Dim retval As New SortedList(Of String, GroupTime)
        Try
            Using myConn As New SqlConnection(My.Settings.ProdConnectionString)
                myConn.Open()

                Using cmd As New SqlCommand("SELECT * FROM GroupTimeMaster", myConn)
                    Using dr = cmd.ExecuteReader
                        Do While dr.Read
                            Dim tm As New TimeMaster
                            With tm
                                .UniqueID = Utils.Nz(dr.Item("UniqueID"), -1)
                                .GroupName = Utils.Nz(dr.Item("GroupName"), "")
                                ' A null start or stop becomes MinValue. If both are null they are
                                ' equal, so AddTimeMaster flags the entry as spanning midnight.
                                .StartTime = Utils.Nz(dr.Item("StartTime"), TimeSpan.MinValue)
                                .StopTime = Utils.Nz(dr.Item("StopTime"), TimeSpan.MinValue)
                            End With
                            ' The first row of a group creates its GroupTime through the
                            ' two-argument constructor, and later rows are added to that same
                            ' object.
                            If retval.ContainsKey(tm.GroupName) Then
                                retval(tm.GroupName).AddTimeMaster(tm)
                            Else
                                retval.Add(tm.GroupName, New GroupTime(tm.GroupName, tm))
                            End If
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
        End Try

        Return retval
    End Function
    ''' <summary>
    ''' Checks the calendar table on its own connection string for a row with the given date that is
    ''' marked as a work day.
    ''' </summary>
    Public Shared Function IsWorkDay(ByVal WorkDate As Date) As Boolean
        Dim bResult As Boolean = False
        Try
            Using myConn As New SqlConnection(My.Settings.OrionConnectionString)
                myConn.Open()

                Using cmd As New SqlCommand("SELECT DayOfTheWeek FROM tbl_Days WHERE (CalendarDate = @WorkDate) AND (WorkDay = 'True')", myConn)
                    cmd.Parameters.AddWithValue("@WorkDate", WorkDate.Date)
                    ' When no row matches, ExecuteScalar returns Nothing and CInt gives 0, so the
                    ' result is False. A null DayOfTheWeek makes CInt throw, which is logged and
                    ' also leaves False.
                    bResult = (CInt(cmd.ExecuteScalar) > 0)
                End Using
            End Using
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
        End Try

        Return bResult
    End Function
    ''' <summary>
    ''' Returns how long it has been since the last MoveSpy post. It returns a zero TimeSpan when
    ''' either read fails or when either table gave no time.
    ''' </summary>
    Public Shared Function PostingInactivityTimespan() As TimeSpan
        Dim retval As New TimeSpan
        Dim tmpObsTagLastMove As DateTime = DateTime.MinValue
        Dim tmpMoveSpyTagLastActivity As DateTime = DateTime.MinValue

        Try
            Using myConn As New SqlConnection(My.Settings.ProdConnectionString)
                myConn.Open()

                'Test for the last observation tag move
                Using cmd As New SqlCommand("SELECT MAX(dtTimeAtCall) AS LastActiveTime FROM ObservationTag", myConn)
                    Dim o = cmd.ExecuteScalar
                    ' MAX over an empty table returns a database null rather than Nothing, so
                    ' CDate throws and the catch leaves the result at zero.
                    If o IsNot Nothing Then tmpObsTagLastMove = CDate(o)
                End Using

                'Test for last MoveSpy activity post
                Using cmd As New SqlCommand("SELECT MAX(MoveSpyDate) AS LastMoveSpyDate FROM MoveSpyTrack", myConn)
                    Dim o = cmd.ExecuteScalar
                    If o IsNot Nothing Then tmpMoveSpyTagLastActivity = CDate(o)
                End Using
            End Using
            ' Both latest times must have been read, but only the MoveSpy time is used for the
            ' elapsed span.
            If tmpObsTagLastMove <> DateTime.MinValue AndAlso tmpMoveSpyTagLastActivity <> DateTime.MinValue Then
                retval = TimeGlobs.CDTNow - tmpMoveSpyTagLastActivity
            End If
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex)
        End Try

        Return retval
    End Function
    ''' <summary>
    ''' Inserts an alarm through the stored procedure and returns its scalar result as an Integer,
    ''' or -1 when anything fails.
    ''' </summary>
    Public Shared Function AddAlarmObservation(ByVal AlarmObs As AlarmObservation) As Integer
        Dim retval As Integer = -1
        Try
            Using myConn As New SqlConnection(My.Settings.ProdConnectionString)
                Dim cmd As New SqlCommand("AddAlarmObservation", myConn)
                cmd.CommandType = CommandType.StoredProcedure
                ' The parameters are built and null-mapped before the connection opens.
                cmd.Parameters.AddRange(AlarmObservationToSqlParameters(AlarmObs))
                myConn.Open()
                retval = CInt(cmd.ExecuteScalar)
            End Using
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
        End Try
        Return retval
    End Function
    Public Shared Function ClearAlarm(ByVal AlarmObs As AlarmObservation) As Boolean
        Dim retval As Boolean = False
        Try
            Using myConn As New SqlConnection(My.Settings.MonConnectionString)
                Dim cmd As New SqlCommand("ClearAlarm", myConn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("Station", AlarmObs.Station)
                cmd.Parameters.AddWithValue("Cleared", AlarmObs.Cleared)
                cmd.Parameters.AddWithValue("TimeCleared", AlarmObs.TimeCleared)
                cmd.Parameters.AddWithValue("ClearedBy", AlarmObs.ClearedBy)
                myConn.Open()
                ' Any positive number of affected rows counts as cleared.
                retval = cmd.ExecuteNonQuery > 0
            End Using
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
        End Try
        Return retval
    End Function
    Public Shared Function UpdateAlarmObservation(ByVal AlarmObs As AlarmObservation) As Boolean
        Dim retval As Boolean = False
        Try
            Using myConn As New SqlConnection(My.Settings.MonConnectionString)
                Dim cmd As New SqlCommand("UpdateAlarmObservation", myConn)
                cmd.CommandType = CommandType.StoredProcedure
                ' The alarm id goes in ahead of the shared parameter set, and success needs
                ' exactly one affected row.
                cmd.Parameters.AddWithValue("iAlarmId", AlarmObs.UniqueId)
                cmd.Parameters.AddRange(AlarmObservationToSqlParameters(AlarmObs))
                myConn.Open()
                retval = (cmd.ExecuteNonQuery = 1)
            End Using
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Builds the shared alarm parameter set used by AddAlarmObservation and
    ''' UpdateAlarmObservation.
    ''' </summary>
    Private Shared Function AlarmObservationToSqlParameters(ByVal AlarmObs As AlarmObservation) As SqlClient.SqlParameter()
        Dim p() As SqlClient.SqlParameter = {
          New SqlClient.SqlParameter("AlarmTime", AlarmObs.AlarmTime),
          New SqlClient.SqlParameter("Station", AlarmObs.Station),
          New SqlClient.SqlParameter("AlarmType", AlarmObs.AlarmType),
          New SqlClient.SqlParameter("Level1Notified", AlarmObs.Level1Notified),
          New SqlClient.SqlParameter("Level2Notified", AlarmObs.Level2Notified),
          New SqlClient.SqlParameter("Cleared", AlarmObs.Cleared),
          New SqlClient.SqlParameter("TimeCleared", AlarmObs.TimeCleared),
          New SqlClient.SqlParameter("ClearedBy", AlarmObs.ClearedBy)
        }
        ' Nothing becomes DBNull so the procedure receives a database null instead of an unset
        ' parameter.
        For Each pm As IDataParameter In p
            If pm.Value Is Nothing Then
                pm.Value = DBNull.Value
            End If
            ' The type is inferred from each value, so Date fields arrive as DateTime. A
            ' Date.MinValue is sent as null, which the readers turn back into Date.MinValue.
            If pm.DbType = DbType.DateTime Then
                If CDate(pm.Value) = Date.MinValue Then pm.Value = DBNull.Value
            End If
        Next
        Return p
    End Function
    ''' <summary>
    ''' Returns every alarm that is not cleared, across all stations.
    ''' </summary>
    Public Shared Function GetActiveAlarms() As List(Of AlarmObservation)
        Dim retval As New List(Of AlarmObservation)
        ' Errors are logged. Rows read before a failure are still returned.
        Try
            Using myConn As New SqlConnection(My.Settings.MonConnectionString)
                myConn.Open()
                Using dr = New SqlCommand("SELECT * FROM AlarmObservation WHERE Cleared=0", myConn).ExecuteReader
                    Do While dr.Read
                        Dim alarm As New AlarmObservation
                        With alarm
                            ' Null columns become defaults: -1 for the id, Date.MinValue for
                            ' times, an empty string for text and False for flags. AlarmType falls
                            ' back to enum value 0.
                            .UniqueId = Utils.Nz(dr.Item("iAlarmId"), -1)
                            .AlarmTime = Utils.Nz(dr.Item("AlarmTime"), Date.MinValue)
                            .Station = Utils.Nz(dr.Item("Station"), "")
                            .AlarmType = CType(Utils.Nz(dr.Item("AlarmType"), 0), AlarmObservation.ObservationType)
                            .Level1Notified = Utils.Nz(dr.Item("Level1Notified"), False)
                            .Level2Notified = Utils.Nz(dr.Item("Level2Notified"), False)
                            .Cleared = Utils.Nz(dr.Item("Cleared"), False)
                            .TimeCleared = Utils.Nz(dr.Item("TimeCleared"), Date.MinValue)
                            .ClearedBy = Utils.Nz(dr.Item("ClearedBy"), "")
                        End With
                        retval.Add(alarm)
                    Loop
                End Using
            End Using
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Same mapping as GetActiveAlarms, but only for the uncleared alarms of one station.
    ''' </summary>
    Public Shared Function GetStationActiveAlarms(ByVal Station As String) As List(Of AlarmObservation)
        Dim retval As New List(Of AlarmObservation)
        Try
            Using myConn As New SqlConnection(My.Settings.MonConnectionString)
                myConn.Open()
                Dim cmd As New SqlCommand("SELECT * FROM AlarmObservation WHERE Cleared = 0 And Station = @Station", myConn)
                cmd.Parameters.AddWithValue("Station", Station)
                Using dr = cmd.ExecuteReader
                    Do While dr.Read
                        Dim alarm As New AlarmObservation
                        With alarm
                            .UniqueId = Utils.Nz(dr.Item("iAlarmId"), -1)
                            .AlarmTime = Utils.Nz(dr.Item("AlarmTime"), Date.MinValue)
                            .Station = Utils.Nz(dr.Item("Station"), "")
                            .AlarmType = CType(Utils.Nz(dr.Item("AlarmType"), 0), AlarmObservation.ObservationType)
                            .Level1Notified = Utils.Nz(dr.Item("Level1Notified"), False)
                            .Level2Notified = Utils.Nz(dr.Item("Level2Notified"), False)
                            .Cleared = Utils.Nz(dr.Item("Cleared"), False)
                            .TimeCleared = Utils.Nz(dr.Item("TimeCleared"), Date.MinValue)
                            .ClearedBy = Utils.Nz(dr.Item("ClearedBy"), "")
                        End With
                        retval.Add(alarm)
                    Loop
                End Using
            End Using
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Returns every alarm, cleared or not, with the same null mapping. On an error, it returns the
    ''' rows read before the failure.
    ''' </summary>
    Public Shared Function GetAlarmList() As List(Of AlarmObservation)
        Dim retval As New List(Of AlarmObservation)
        Try
            Using myConn As New SqlConnection(My.Settings.MonConnectionString)
                myConn.Open()
                Using dr = New SqlCommand("SELECT * FROM AlarmObservation", myConn).ExecuteReader
                    Do While dr.Read
                        Dim alarm As New AlarmObservation
                        With alarm
                            .UniqueId = Utils.Nz(dr.Item("iAlarmId"), -1)
                            .AlarmTime = Utils.Nz(dr.Item("AlarmTime"), Date.MinValue)
                            .Station = Utils.Nz(dr.Item("Station"), "")
                            .AlarmType = CType(Utils.Nz(dr.Item("AlarmType"), 0), AlarmObservation.ObservationType)
                            .Level1Notified = Utils.Nz(dr.Item("Level1Notified"), False)
                            .Level2Notified = Utils.Nz(dr.Item("Level2Notified"), False)
                            .Cleared = Utils.Nz(dr.Item("Cleared"), False)
                            .TimeCleared = Utils.Nz(dr.Item("TimeCleared"), Date.MinValue)
                            .ClearedBy = Utils.Nz(dr.Item("ClearedBy"), "")
                        End With
                        retval.Add(alarm)
                    Loop
                End Using
            End Using
        Catch ex As Exception
            Utils.LogMessage(Logger.LogLevel.Error, "Exception:  {0}", ex.Message)
        End Try
        Return retval
    End Function
End Class
