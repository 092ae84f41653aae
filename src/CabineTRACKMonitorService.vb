' Runs a duplex service that keeps a shared list of client callback channels, pushes every station
' alarm raised by SystemManager to each subscriber, and passes alarm queries and clearing straight
' through to SystemManager. Subscribe and Unsubscribe take the callback channel from the current
' operation context and add it to or remove it from the list. A one-minute timer pings each
' subscriber. Any callback that fails during a ping or an alarm push is collected, then removed
' after the loop's lock is released. Every read or write of the list happens under SyncLock on the
' list itself.
Imports CabineTRACKHostLibrary
Imports RenleTro
Imports RenleTro.Logger

Public Class CabineTRACKMonitorService
    Implements ICabineTRACKMonitorService

    Private Shared _clients As New List(Of ICabineTRACKMonitorServiceCallback)
    Private Shared _timer As Timers.Timer

    Shared Sub New()
        ' Runs once per type, before any instance exists, so all instances share one timer.
        AddHandler SystemManager.StationAlarm, AddressOf HandleOnAnAlarm
        ' The interval is in milliseconds, so the subscriber check runs once a minute.
        _timer = New Timers.Timer(60000)
        AddHandler _timer.Elapsed, AddressOf CheckSubscribers
        _timer.Enabled = True
    End Sub

    Public Function GetVersion() As String Implements ICabineTRACKMonitorService.GetVersion
        Return GetType(CabineTRACKMonitorService).Assembly.GetName().Version.ToString()
    End Function

    Public Sub Subscribe() Implements ICabineTRACKMonitorService.Subscribe
        Dim callback As ICabineTRACKMonitorServiceCallback = ServiceModel.OperationContext.Current.GetCallbackChannel(Of ICabineTRACKMonitorServiceCallback)()
        HandleSubscribe(callback)
    End Sub


    Public Sub Unsubscribe() Implements ICabineTRACKMonitorService.Unsubscribe
        Dim callback As ICabineTRACKMonitorServiceCallback = ServiceModel.OperationContext.Current.GetCallbackChannel(Of ICabineTRACKMonitorServiceCallback)()
        Unsubscribe(callback)
    End Sub

    Public Function GetAllActiveAlarms() As System.Collections.Generic.List(Of AlarmObservation) Implements ICabineTRACKMonitorService.GetAllActiveAlarms
        Return SystemManager.GetAllActiveAlarms()
    End Function

    Public Sub ClearAlarmByStation(AlarmObs As AlarmObservation) Implements ICabineTRACKMonitorService.ClearAlarmByStation
        SystemManager.ClearAlarmByStation(AlarmObs)
    End Sub

    Private Shared Sub CheckSubscribers(state As Object, args As Timers.ElapsedEventArgs)
        ' The timer is stopped while the pings run, so a slow round cannot overlap the next
        ' Elapsed event; it is restarted once dead clients are removed.
        _timer.Enabled = False
        Dim deadClients As New List(Of ICabineTRACKMonitorServiceCallback)
        SyncLock _clients
            ' Failed clients are only recorded here, because removing items from the list inside
            ' For Each would throw.
            For Each client In _clients
                Try
                    client.Ping()
                Catch ce As Exception
                    LogIt(LogLevel.Debug, $"Client (callback) disconnected: {ce.ToString}{vbCrLf}{ce.StackTrace}")
                    deadClients.Add(client)
                End Try
            Next
        End SyncLock
        RemoveClients(deadClients)
        _timer.Enabled = True
    End Sub

    ''' <summary>
    ''' This runs on whatever thread raises StationAlarm. A failure on one client does not stop
    ''' delivery to the others: communication faults are logged at Debug and other errors at Error.
    ''' </summary>
    Private Shared Sub HandleOnAnAlarm(alarm As AlarmObservation)
        Dim deadClients As New List(Of ICabineTRACKMonitorServiceCallback)
        SyncLock _clients
            For Each client In _clients
                Try
                    client.UpdateAvailableAlarm(alarm)
                Catch ce As ServiceModel.CommunicationException
                    deadClients.Add(client)
                    LogIt(LogLevel.Debug, "Client (callback) disconnected: {0}" & vbCrLf & "{1}", ce.ToString, ce.StackTrace)
                Catch ex As Exception
                    deadClients.Add(client)
                    LogIt(LogLevel.Error, "Client (callback) disconnected: {0}", ex.Message)
                End Try
            Next
        End SyncLock
        RemoveClients(deadClients)
    End Sub

    Private Shared Sub RemoveClients(deadClients As List(Of ICabineTRACKMonitorServiceCallback))
        ' With no failed clients, nothing is done.
        If deadClients.Count > 0 Then
            For Each bad In deadClients
                Try
                    Unsubscribe(bad)
                Catch ex As Exception

                End Try
            Next
            deadClients.Clear()
        End If
    End Sub

    Private Sub HandleSubscribe(callback As ICabineTRACKMonitorServiceCallback)
        SyncLock _clients
            ' A Nothing callback, for example from a call with no duplex channel, is ignored.
            If callback IsNot Nothing Then
                ' Duplicates are not checked; one Unsubscribe drops every entry of the client's session.
                _clients.Add(callback)
            End If
        End SyncLock
    End Sub

    Private Shared Sub Unsubscribe(callback As ICabineTRACKMonitorServiceCallback)
        SyncLock _clients
            Try
                ' Matched by session: Mono hands out a new callback proxy on every call.
                _clients.RemoveAll(Function(c) c Is callback OrElse CType(c, ServiceModel.IContextChannel).SessionId = CType(callback, ServiceModel.IContextChannel).SessionId)
            Catch ex As Exception

            End Try
        End SyncLock
    End Sub

End Class
