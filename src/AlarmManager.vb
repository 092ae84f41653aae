Imports System.Threading
Imports System.Timers

Imports RenleTro
Imports RenleTro.Threading
Imports RenleTro.Logger
Imports RenleTro.Utility

Imports CabineTRACKHostLibrary

Public Class AlarmManager
    Inherits ThreadManager

    Private AlarmQueue As New BlockingQueue(Of AlarmObservation)(1000)
    Private ActiveAlarms As List(Of AlarmObservation)

    Private NotificationTimer As System.Timers.Timer

    Public Event StationAlarm As StationAlarmDelegate

    Private ReloadEvent As New ManualResetEvent(False)
    Private EmailMgr As EmailManager
    Private Shared ReadOnly Instance As New AlarmManager

#Region "Public Interface"
    Public Overrides ReadOnly Property Name As String
        Get
            Return "Alarm Manager"
        End Get
    End Property

    Public Function LogAlarm(Alarm As AlarmObservation) As Boolean
        ' Returns False instead of blocking when the queue already holds its 1000-item capacity.
        If AlarmQueue.IsFull Then
            Log(LogLevel.ERR_WARN, "Alarm Queue Full. Alarm Count: " & AlarmQueue.Count.ToString)
            Return False
        End If

        AlarmQueue.Enqueue(Alarm.Copy, 1000)
        Return True
    End Function

    Public Shared Function GetInstance() As AlarmManager
        Return Instance
    End Function

    ''' <summary>Marks the station's alarms cleared in the database; True when any row changed.</summary>
    Public Function ClearActiveAlarmByStation(Alarm As AlarmObservation) As Boolean
        Alarm.Cleared = True
        If Alarm.TimeCleared = Date.MinValue Then Alarm.TimeCleared = Date.Now
        Return DBManager.ClearAlarm(Alarm)
    End Function

    Public Shared Function IsStationInAlarm(Station As StationInfo) As Boolean
        Return DBManager.GetStationActiveAlarms(Station.StationName).Any()
    End Function

    Public Function GetAllActiveAlarms() As List(Of AlarmObservation)
        Return DBManager.GetActiveAlarms
    End Function

#End Region

#Region "ThreadManager"
    Protected Overrides Sub ThreadMain()
        ' Array order fixes the Select Case numbers. WaitAny returns the lowest signalled index,
        ' so a stop request wins over pending alarms or a reload.
        Dim [Handles]() As WaitHandle = New WaitHandle() {StopEvent, AlarmQueue.WaitHandle, ReloadEvent}
        Dim iResult As Integer
        Dim StopExecuting As Boolean = False

        Dim WaitTimeout As Integer = 1000

        ' MyClass calls this class's InitManager even if a derived class overrides it.
        Call MyClass.InitManager()

        Do

            Try
                If StopEvent.WaitOne(0, False) Then
                    StopExecuting = True
                Else
                    iResult = WaitHandle.WaitAny([Handles], WaitTimeout)

                    Select Case iResult
                        Case 0
                            StopExecuting = True
                        Case 1
                            ' Drains everything queued before waiting again.
                            Do Until AlarmQueue.IsEmpty
                                LogAlarmToDB(AlarmQueue.Dequeue)
                            Loop
                        Case 2
                            Observe_ReloadConfiguration()
                        Case Else
                    End Select
                End If

            Catch ex As Exception
                Call Log(LogLevel.ERR_ERROR, "Exception in Main Thread: {0}", ex.ToString)
                Call NATServer.Nap()
            End Try
        Loop Until StopExecuting

        Call MyClass.ShutDownManager()

    End Sub

    Protected Sub InitManager()
        Log(LogLevel.GENERAL, "Initializing Alarm Manager")

        EmailMgr = EmailManager.GetEmailManager

        EmailMgr.RegisterQueueForChanges()

        '   Create our timer object.
        NotificationTimer = New System.Timers.Timer()
        NotificationTimer.AutoReset = True
        ' Elapsed runs on a thread-pool thread, so OnTimer only signals ReloadEvent and the reload
        ' itself runs on the main thread.
        AddHandler NotificationTimer.Elapsed, AddressOf OnTimer

        '   Load all alarms from table LogAlarms where alarm has NOT been cleared. To store in Memory.
        LoadNonClearedAlarms()

    End Sub

    Protected Sub ShutDownManager()
        EmailMgr.UnregisterQueueForChanges()
        NotificationTimer.Dispose()
    End Sub

#End Region

#Region "Load Non-Cleared Alarms from Table LogAlarms"
    Private Sub LoadNonClearedAlarms()
        '   fetch records from Table LogAlarms and load them into ActiveAlarms.
        ActiveAlarms = DBManager.GetActiveAlarms

        '   Notify on alarms older than the notification frequency,
        '   and find the next new alarm to start the timer for.
        Dim NextMAlarmTime As DateTime = DateTime.MaxValue

        For Each Alarm In ActiveAlarms
            ' Aged alarms are e-mailed again on every reload.
            If Alarm.IsOlderThan(App.Configuration.Level1AlarmTimeout) Then
                EmailMgr.EmailAlarm(Alarm)
            End If

            If Not Alarm.Level2Notified Then
                '   Find the closest alarm - this could be this one or not.
                If NextMAlarmTime.CompareTo(Alarm.AlarmTime) = 1 Then
                    '   Only take alarms that are still new
                    If Not Alarm.IsOlderThan(App.Configuration.Level1AlarmTimeout) Then
                        NextMAlarmTime = Alarm.AlarmTime
                    End If
                End If
            End If
        Next

        ' MaxValue here means no alarm qualified, so the timer is left as it was.
        If NextMAlarmTime.CompareTo(DateTime.MaxValue) <> 0 Then
            ' Time left until the closest new alarm reaches the frequency. For example, a
            ' 30-minute frequency and an alarm 10 minutes old give (30 - 10) * 60 * 1000 =
            ' 1,200,000 ms.
            NotificationTimer.Interval = (App.Configuration.Level1AlarmTimeout - DateTime.Now.Subtract(NextMAlarmTime).TotalMinutes) * 60 * 1000
            NotificationTimer.Enabled = True
        End If

    End Sub

#End Region

#Region "Run - Queue Handlers - Handle logging alarm"
    Private Sub LogAlarmToDB(Alarm As AlarmObservation)

        '   If The alarm is a =Host= type, it is unique and we will leave it alone.

        If Alarm.AlarmType = AlarmObservation.ObservationType.Host Then
            Call DBManager.AddAlarmObservation(Alarm)
            Return
        End If

        Dim DuplicateFound = False

        If Alarm.AlarmType <> AlarmObservation.ObservationType.Emergency Then
            '   The Alarm is a =Terminal= alarm and should be de-duped.
            '   If the alarm IS an Emergency Button alarm, it should be unique and we will leave it alone.

            Dim CandidateAlarms As List(Of AlarmObservation) = Nothing

            '   Always check the dedup possibility as the Terminal Alarm type returned from the PIT is different.
            CandidateAlarms = DBManager.GetStationActiveAlarms(Alarm.Station)
            If CandidateAlarms.Count > 0 Then
                For Each CandidateAlarm In CandidateAlarms
                    ' Any active alarm of the same type on this station counts as a duplicate. A
                    ' duplicate is not logged, e-mailed or raised, but it still starts the timer
                    ' below.
                    If CandidateAlarm.AlarmType = Alarm.AlarmType Then
                        '   The Alarm is a =Terminal= Alarm and it is a duplicate of an Active Alarm on the same Terminal so don't log.
                        DuplicateFound = True
                    End If
                Next
            End If
        End If

        '   ALARM is unique - either unique by nature, or dedup logic ALLOWED the log to occur.
        If DuplicateFound = False Then
            ' UniqueId is set before e-mailing and raising the event, so both see the stored id.
            Alarm.UniqueId = DBManager.AddAlarmObservation(Alarm)

            EmailMgr.EmailAlarm(Alarm)

            RaiseEvent StationAlarm(Alarm)
        End If

        '   Start the notification timer if it is not already running.
        If Not NotificationTimer.Enabled Then
            ' Minutes to milliseconds, for example 15 gives 900,000.
            NotificationTimer.Interval = App.Configuration.Level1AlarmTimeout * 60 * 1000
            NotificationTimer.Enabled = True
        End If

    End Sub

#End Region

#Region "Observation Handler"
    Private Sub Observe_ReloadConfiguration()
        LoadNonClearedAlarms()
        ' ReloadEvent is manual-reset and stays signalled until Reset, so without this WaitAny
        ' would return 2 on every pass.
        ReloadEvent.Reset()
    End Sub

    Private Sub OnTimer(source As Object, e As ElapsedEventArgs)
        '   Signal the main thread to reload the active alarms.
        ReloadEvent.Set()
    End Sub
#End Region

End Class
