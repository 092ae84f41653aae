' Runs as a single shared thread manager that, once its thread starts, creates and registers the
' purge, alarm, core-service and posting monitor threads. It then blocks until its serializer
' handle is signalled and shuts them all down. When the core queue service reports Running, it
' attaches to the core control; on each connect it starts an activity monitor for the active
' stations and enables a one-minute timer. Timer ticks, station events, duplicate tags and posting
' or station activity reports all end as alarms logged through the shared alarm manager. That
' manager's station alarms are re-raised through the shared StationAlarm event, and the handlers
' share the core control, activity monitor and station list set on connect.
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Threading
Imports CabineTRACKHostLibrary
Imports CabineTRACKHostLibrary.DBUtilities
Imports Westwind.Utilities
Imports RenleTro
Imports RenleTro.Threading
Imports RenleTro.CabineTRACK.AWC
Imports RenleTro.CabineTRACK.AWC.Comm
Imports RenleTro.Extensions
Imports RenleTro.Utility

Public Class SystemManager
    Inherits ThreadManager
    ''' <summary>
    ''' Shared so the shared ClearAlarmByStation and GetAllActiveAlarms can reach it; when it is
    ''' Nothing, those calls do nothing or return an empty list.
    ''' </summary>
    Private Shared mAlarmMgr As AlarmManager = AlarmManager.GetInstance()
    Private mDbPurgeMgr As DatabasePurgeManager
    Private mActvtyMonitor As ActivityMonitor
    Private mPostingMonitor As PostingMonitor
    Private mPerfUpdateTimer As Timers.Timer
    Protected mMonitorConfig As MonitorConfig
    Private mActiveStations As List(Of StationInfo)
    Private Const MASTER_THREAD_NAME As String = "CabineTRACK Host"
    Private Const SYSMGR_THREAD_NAME As String = "System Manager"
    Private Const NO_ACTIVITY_ALARM_FORMAT As String = "Activity Monitor: no activity at station {0} ({1}) at {2}"
    Private mCoreSvcMonitor As ServiceMonitor
    Private mCtCore As CoreUIControl
    ''' <summary>
    ''' Shared field initializers run in declaration order, so mAlarmMgr is already set when this
    ''' instance is built for GetInstance.
    ''' </summary>
    Protected Shared mSysMgr As SystemManager = New SystemManager()

    ''' <summary>
    ''' CreateStationAlarm re-raises every StationAlarm from the alarm manager here, so subscribers
    ''' need no reference to the alarm manager.
    ''' </summary>
    Public Shared Event StationAlarm As StationAlarmDelegate


    Public Overrides ReadOnly Property Name As String
        Get
            Return SYSMGR_THREAD_NAME
        End Get
    End Property

    Public Shared Function GetInstance() As SystemManager
        Return mSysMgr
    End Function

    Public Shared Sub ClearAlarmByStation(ByVal AlarmObs As AlarmObservation)
        If mAlarmMgr IsNot Nothing Then
            mAlarmMgr.ClearActiveAlarmByStation(AlarmObs)
        End If
    End Sub

    Public Shared Function GetAllActiveAlarms() As List(Of AlarmObservation)
        If mAlarmMgr IsNot Nothing Then
            Return mAlarmMgr.GetAllActiveAlarms
        Else
            Return New List(Of AlarmObservation)
        End If
    End Function

    ''' <summary>
    ''' WaitOne gives up after 1000 ms; WaitAny on the same single handle then blocks with no
    ''' timeout, so the loop's next check runs only after the handle is signalled.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        InitManager()
        Dim threadsToWaitOn(0) As WaitHandle
        threadsToWaitOn(0) = Me.ExecutionSerializerWaitHandle

        Do
            If Me.ExecutionSerializerWaitHandle.WaitOne(1000, False) Then
                Exit Do
            End If
            WaitHandle.WaitAny(threadsToWaitOn)
        Loop

        ShutdownManager()
    End Sub

    Protected Sub InitManager()
        LogMessage(Logger.LogLevel.Debug, "Initializing System Manager")
        mDbPurgeMgr = DatabasePurgeManager.GetInstance()
        ThreadManager.AddThread(mDbPurgeMgr)

        ' The handler is attached before the alarm manager's thread is added, so alarms raised
        ' once it runs are forwarded.
        AddHandler mAlarmMgr.StationAlarm, AddressOf CreateStationAlarm
        ThreadManager.AddThread(mAlarmMgr)

        mCoreSvcMonitor = ServiceMonitor.GetMonitor(GetMonitorString(MonitorType.CoreQueueService))
        AddHandler mCoreSvcMonitor.ServiceStatusChanged, AddressOf HandleCoreMonitorStatusChange
        ThreadManager.AddThread(mCoreSvcMonitor)

        mPerfUpdateTimer = New Timers.Timer
        ThreadManager.RegisterTimer(mPerfUpdateTimer, True)
        ' This handler calls mCtCore, which exists only after the core service runs; the timer has
        ' no interval and stays off until HandleConnectionStatusChange sets both.
        AddHandler mPerfUpdateTimer.Elapsed, AddressOf CalculateActivityAlarm

        mPostingMonitor = PostingMonitor.GetInstance()
        AddHandler mPostingMonitor.PostingActivityOutofRange, AddressOf CreatePostingAlarm
        ThreadManager.AddThread(mPostingMonitor)

    End Sub

    Protected Sub ShutdownManager()
        LogMessage(Logger.LogLevel.Debug, "Shutting down System Manager")
        ' mCtCore and mActvtyMonitor are still Nothing here if the core service never ran or never
        ' connected.
        ThreadManager.ThreadShutdownComplete(5000, mCtCore, mDbPurgeMgr, mActvtyMonitor,
                                             mAlarmMgr, mPostingMonitor, mCoreSvcMonitor)
    End Sub

    ''' <summary>
    ''' The decision uses the monitor's own Status, not the ServiceStatus argument. On any other
    ''' state the handlers are removed, but mCtCore and its thread are kept.
    ''' </summary>
    Private Sub HandleCoreMonitorStatusChange(ByVal ServiceName As String, ByVal ServiceStatus As ServiceControllerStatus)
        If mCoreSvcMonitor.Status = ServiceControllerStatus.Running Then
            mCtCore = CoreUIControl.GetCoreControl(App.Configuration.CoreEndpointName)
            AddHandler mCtCore.CoreConnectionStatusChanged, AddressOf HandleConnectionStatusChange
            AddHandler mCtCore.StationChanged, AddressOf HandleCoreStationEvent
            AddHandler mCtCore.DuplicateTagProduced, AddressOf HandleActivityAlarm
            ThreadManager.AddThread(mCtCore)
        Else
            If mCtCore IsNot Nothing Then
                RemoveHandler mCtCore.CoreConnectionStatusChanged, AddressOf HandleConnectionStatusChange
                RemoveHandler mCtCore.StationChanged, AddressOf HandleCoreStationEvent
                RemoveHandler mCtCore.DuplicateTagProduced, AddressOf HandleActivityAlarm
            End If
        End If
    End Sub

    ''' <summary>
    ''' Event types other than these two are ignored. Added stations go straight to
    ''' RaiseActivityEvent; stations that went active go through StationWentActive's checks first.
    ''' </summary>
    Private Sub HandleCoreStationEvent(ByVal EventType As StationEventType, ByVal Station As StationInfo)
        Select Case EventType
            Case StationEventType.AddedToConfiguration
                RaiseActivityEvent(Station)
            Case StationEventType.WentActive
                StationWentActive(Station)
        End Select
    End Sub

    Private Sub HandleActivityAlarm(ByVal DuplicateTagObs As TagObservation)
        ' The empty third argument stands where RaiseActivityEvent passes the device type; the tag
        ' ID goes as an extra trailing argument.
        mAlarmMgr.LogAlarm(AlarmEventFactory.ActivityOutOfRangeAlarm(DuplicateTagObs.Timestamp, DuplicateTagObs.StationName, "", AlarmObservation.ObservationType.DuplicateTagAttempted, DuplicateTagObs.TagID.ToString()))
    End Sub

    Private Sub CreateStationAlarm(ByVal AlarmEvent As AlarmObservation)
        RaiseEvent StationAlarm(AlarmEvent)
    End Sub

    Private Sub CreatePostingAlarm(ByVal sender As Object, ByVal e As AlarmObservation)
        mAlarmMgr.LogAlarm(e)
    End Sub

    Private Sub HandleStationActivityAlarm(ByVal sender As Object, ByVal e As AlarmObservation)
        mAlarmMgr.LogAlarm(e)
    End Sub

    Private Sub CalculateActivityAlarm(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' The station list is refetched on each tick, so stations added or dropped since connect
        ' are picked up.
        mActiveStations = mCtCore.GetActiveStationConfig()

        For Each station In mActiveStations
            ' Stations already in alarm or with notifications off are skipped; RaiseActivityEvent
            ' checks both again.
            If Not AlarmManager.IsStationInAlarm(station) AndAlso station.StnConfig.AlarmNotificationsActive Then
                RaiseActivityEvent(station)
            End If
        Next

    End Sub

    Private Sub StationWentActive(ByVal Station As StationInfo)
        ' The activity monitor is updated here and again inside RaiseActivityEvent, so a station
        ' that raises is updated twice.
        mActvtyMonitor.UpdateStation(Station)

        If Station.StnConfig.AlarmNotificationsActive = True Then
            If Not AlarmManager.IsStationInAlarm(Station) Then
                RaiseActivityEvent(Station)
            End If
        End If
    End Sub

    Private Sub RaiseActivityEvent(ByVal Station As StationInfo)
        mActvtyMonitor.UpdateStation(Station)

        If Station.StnConfig.AlarmNotificationsActive = True Then
            Dim isWorkDay As Boolean = DBManager.IsWorkDay(Now)
            ' With no group name this stays MinValue, which is earlier than any time of day. On a
            ' work day that makes isAfterHours true.
            Dim dayStopTime As TimeSpan = TimeSpan.MinValue
            If Not String.IsNullOrEmpty(Station.StnConfig.GroupName) Then
                DBManager.GetDayStopTimeByGroup(Station.StnConfig.GroupName, dayStopTime)
            End If
            ' After hours only on a work day once the day's stop time has passed. For example,
            ' a stop time of 18:00 at 19:30 local time gives CompareTo < 0, so it is after hours.
            ' Otherwise it is never after hours.
            Dim isAfterHours As Boolean = If(isWorkDay, dayStopTime.CompareTo(Now.TimeOfDay) < 0, False)
            ' Both conditions must hold; a station with DoNotMonitorAfterHours set is still
            ' checked during working hours and on non-work days.
            If Station.StnConfig.DoNotMonitorAfterHours = True And isAfterHours = True Then
                Exit Sub
            End If
            ' Checked again because the AddedToConfiguration path reaches here without an earlier
            ' alarm check.
            If Not AlarmManager.IsStationInAlarm(Station) Then
                Dim alarmContext As String = String.Format("Station {0}: No activity detected in the configured alarm time", Station.StationName)
                Dim alarmDescription As String = String.Format(NO_ACTIVITY_ALARM_FORMAT, Station.StationName, Station.DeviceType, Now.ToString("yyyy-MM-dd HH:mm:ss"))
                Dim alarmObs As AlarmObservation = AlarmEventFactory.ActivityOutOfRangeAlarm(Date.Now, Station.StationName, Station.DeviceType, AlarmObservation.ObservationType.ActivityOutOfRange)
                mAlarmMgr.LogAlarm(alarmObs)
            End If
        End If
    End Sub

    Private Sub HandleConnectionStatusChange(sender As Object, connected As Boolean)
        ' A disconnect changes nothing here: the old activity monitor and the timer keep running
        ' until the next connect replaces or re-enables them.
        If connected = True Then
            mActiveStations = mCtCore.GetActiveStationConfig()
            ' The activity monitor starts with the stations that are active at connect time; the
            ' one from an earlier connection is stopped.
            If mActvtyMonitor IsNot Nothing Then mActvtyMonitor.Stop(5000)
            mActvtyMonitor = ActivityMonitor.GetMonitor(mActiveStations)
            AddHandler mActvtyMonitor.StationActivityOutOfRange, AddressOf HandleStationActivityAlarm
            ThreadManager.AddThread(mActvtyMonitor)

            ' Timers.Timer intervals are in milliseconds, so CalculateActivityAlarm runs every 60
            ' seconds from now on.
            mPerfUpdateTimer.Interval = 60000
            mPerfUpdateTimer.Enabled = True
        End If
    End Sub

End Class
