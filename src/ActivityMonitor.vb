' Periodically checks tag activity for each configured station against limits held in the
' database, and raises StationActivityOutofRange when a count falls outside them. The constructor
' and UpdateStation fill a list of stations keyed by IP address. On its thread, ThreadMain first
' loads the database stations, then runs RunActivityCheck each time a 60-second wait times out.
' Each check reloads the database stations and group times and joins them to the configured
' stations by IP before comparing counts.
Imports RenleTro.Threading
Imports CabineTRACKHostLibrary
Imports System.Threading

Public Class ActivityMonitor
    Inherits RenleTro.Threading.ThreadManager

    ''' <summary>
    ''' DbStation stays Nothing until ReloadStationList finds a database station with the same IP
    ''' address, so such entries are skipped by RunActivityCheck.
    ''' </summary>
    Private NotInheritable Class StationEntry
        Public Info As CabineTRACKHostLibrary.StationInfo
        Public DbStation As DBManager.Station

        Public Sub New(Info As CabineTRACKHostLibrary.StationInfo)
            Me.Info = Info
        End Sub
    End Class

    Public Delegate Sub StationActivityOutofRangeDelegate(sender As Object, AlarmObs As CabineTRACKHostLibrary.AlarmObservation)

    Public Overrides ReadOnly Property Name As String
        Get
            Return "ActivityMonitor"
        End Get
    End Property

    Public Event StationActivityOutofRange As StationActivityOutofRangeDelegate

    Private DBMgr As DBManager
    Private AWCStations As New SortedList(Of String, StationEntry)

    Private StationList As List(Of DBManager.Station)
    Private GroupList As SortedList(Of String, DBManager.GroupTime)

    Public Shared Function GetMonitor(StnList As List(Of StationInfo)) As ActivityMonitor
        Return New ActivityMonitor(StnList)
    End Function

    ''' <summary>
    ''' SortedList.Add throws ArgumentException on a repeated key, so the list must not hold two
    ''' stations with the same IPAddress.
    ''' </summary>
    Public Sub New(StnList As List(Of StationInfo))
        For Each StnInfo In StnList
            AWCStations.Add(StnInfo.IPAddress, New StationEntry(StnInfo))
        Next
    End Sub


    ''' <summary>
    ''' Adds/updates a station to monitor.
    ''' </summary>
    Public Sub UpdateStation(StnInfo As StationInfo)
        ' Only Info is replaced, so the entry keeps the DbStation link from the last reload.
        If AWCStations.ContainsKey(StnInfo.IPAddress) Then
            AWCStations(StnInfo.IPAddress).Info = StnInfo
        Else
            AWCStations.Add(StnInfo.IPAddress, New StationEntry(StnInfo))
        End If
    End Sub

    Protected Overrides Sub ThreadMain()
        Dim Wait As WaitHandle() = {ManagedMRE}
        Dim WaitIdx As Integer = 0
        Dim Quit As Boolean = False
        Dim CheckInterval As Integer = 60000
        ' Any exception thrown while loading here is not caught in this method, unlike the reload
        ' inside RunActivityCheck.
        InitManager()

        Do
            'Wait for the next cyclic signal.

            If ManagedMRE.WaitOne(0, True) Then
                Quit = True
            Else
                ' WaitAny returns 0 if the handle is signalled within 60000 ms. The loop then
                ' re-polls at the top and quits. A timeout runs a check, so the first check comes
                ' one minute after start.
                WaitIdx = WaitHandle.WaitAny(Wait, CheckInterval)
                If WaitIdx = WaitHandle.WaitTimeout Then
                    'Entering cyclical state
                    RunActivityCheck()
                End If
            End If
        Loop While Not Quit
    End Sub

    Protected Sub InitManager()
        AddToLog(RenleTro.Logger.LogLevel.Trace, Strings.CM_Log_Activity_Start, {})
        ReloadStationList()
    End Sub

    Private Sub ReloadStationList()
        StationList = DBManager.GetStationList()
        GroupList = DBManager.GetGroupTimeMasters()

        'Get the Group list from the database

        For Each DBStn In StationList
            If Not String.IsNullOrWhiteSpace(DBStn.GroupName) Then
                ' The GroupList indexer throws KeyNotFoundException when no group time master has
                ' this name.
                DBStn.AddGroupTime(GroupList(DBStn.GroupName))
            End If

            ' A database station whose IP is not in AWCStations is not monitored.
            If AWCStations.ContainsKey(DBStn.IPAddress) Then AWCStations(DBStn.IPAddress).DbStation = DBStn
        Next
    End Sub

    Protected Sub RunActivityCheck()
        'Load the list of stations each loop.
        Try
            ' Reloading each cycle picks up database changes to limits, groups and station links
            ' without a restart.
            ReloadStationList()
            For Each AWCStation In AWCStations.Values
                If AWCStation.Info.Enabled Then

                    If AWCStation.DbStation IsNot Nothing AndAlso AWCStation.DbStation.MonitorTagActivity() Then
                        Dim WithinTime As Boolean = True
                        Dim DateFrom As Date
                        Dim DateTo As Date

                        ' The count is still queried when the current time is outside the range,
                        ' but no alarm is raised then.
                        WithinTime = AWCStation.DbStation.GetMonitorRange(DateFrom, DateTo)
                        Dim TagCount As Integer
                        If DBManager.GetTagActivityCountByPeriod(AWCStation.DbStation.Name, DateFrom, DateTo, TagCount) Then
                            If WithinTime Then
                                ' Both limits are inclusive of normal activity. With a minimum of
                                ' 5 and a maximum of 20, a count of 4 is low, 21 is high, and 5
                                ' through 20 raise nothing.
                                If (TagCount < AWCStation.DbStation.TagActivityMin) Then
                                    'Too low activity
                                    RaiseEvent StationActivityOutofRange(Me, New AlarmObservation(GroupArea.All, AWCStation.Info.StationName, AWCStation.Info.IPAddress, AlarmObservation.ObservationType.UnusualLowActivity, TagCount))
                                ElseIf (TagCount > AWCStation.DbStation.TagActivityMax) Then
                                    'Too high activity
                                    RaiseEvent StationActivityOutofRange(Me, New AlarmObservation(GroupArea.All, AWCStation.Info.StationName, AWCStation.Info.IPAddress, AlarmObservation.ObservationType.UnusualHighActivity, TagCount))
                                End If
                            End If
                        Else
                            AddToLog(RenleTro.Logger.LogLevel.Warning, Strings.CM_Err_Activity_GetStation_Fail, {})
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' An exception stops the remaining stations for this cycle. The next timeout starts a
            ' full check again.
            AddToLog(RenleTro.Logger.LogLevel.Warning, Strings.CM_Log_Activity_Exception, {ex})
        End Try
    End Sub

End Class
