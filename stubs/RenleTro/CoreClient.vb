' Replacement of the maker's core client (not the maker's code). It talks to the core queue service
' stand-in (stubs/CoreStandIn) over a line protocol on loopback:
'   STATION <tab> name ip device enabled notifications group notAfterHours   (station configuration)
'   ADDED <tab> name | ACTIVE <tab> name | DUPTAG <tab> station tagId        (events)
Imports System.IO
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports CabineTRACKHostLibrary

Namespace CabineTRACK.AWC

    Public Enum MonitorType
        CoreQueueService
    End Enum

    Public Module MonitorNames
        Public Function GetMonitorString(Type As MonitorType) As String
            Return "CabineTRACK Core Queue Service"
        End Function

        ''' <summary>Where a named service answers here: the appSettings entry of that name, as host:port.</summary>
        Friend Function OpenConnection(Endpoint As String) As TcpClient
            Dim value As String = If(System.Configuration.ConfigurationManager.AppSettings(Endpoint), Endpoint)
            Dim parts = value.Split(":"c)
            Return New TcpClient(parts(0), CInt(parts(1)))
        End Function
    End Module

    ''' <summary>Polls whether a service answers and raises ServiceStatusChanged on each change.</summary>
    Public Class ServiceMonitor
        Inherits Threading.ThreadManager

        Public Event ServiceStatusChanged(ServiceName As String, Status As ServiceControllerStatus)
        Private ReadOnly mServiceName As String
        Public Property Status As ServiceControllerStatus = ServiceControllerStatus.Stopped

        Private Sub New(ServiceName As String)
            mServiceName = ServiceName
        End Sub

        Public Shared Function GetMonitor(ServiceName As String) As ServiceMonitor
            Return New ServiceMonitor(ServiceName)
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "ServiceMonitor " & mServiceName
            End Get
        End Property

        Protected Overrides Sub ThreadMain()
            Do
                Dim now As ServiceControllerStatus = ServiceControllerStatus.Stopped
                Try
                    Using OpenConnection(mServiceName)
                        now = ServiceControllerStatus.Running
                    End Using
                Catch ex As Exception
                End Try
                If now <> Status Then
                    Status = now
                    RaiseEvent ServiceStatusChanged(mServiceName, now)
                End If
            Loop Until StopEvent.WaitOne(1000)
        End Sub
    End Class

    Namespace Comm

        ''' <summary>The connection to the core queue service; it connects again until stopped.</summary>
        Public Class CoreUIControl
            Inherits Threading.ThreadManager

            Public Event CoreConnectionStatusChanged(sender As Object, connected As Boolean)
            Public Event StationChanged(EventType As StationEventType, Station As StationInfo)
            Public Event DuplicateTagProduced(Observation As TagObservation)

            Private Shared ReadOnly Controls As New Dictionary(Of String, CoreUIControl)
            Private ReadOnly mEndpoint As String
            Private ReadOnly mStations As New Dictionary(Of String, StationInfo)
            Private mClient As TcpClient

            Private Sub New(Endpoint As String)
                mEndpoint = Endpoint
            End Sub

            Public Shared Function GetCoreControl(Endpoint As String) As CoreUIControl
                SyncLock Controls
                    If Not Controls.ContainsKey(Endpoint) Then Controls(Endpoint) = New CoreUIControl(Endpoint)
                    Return Controls(Endpoint)
                End SyncLock
            End Function

            Friend Shared Sub ResetAll()
                SyncLock Controls
                    For Each c In Controls.Values
                        If c.mClient IsNot Nothing Then c.mClient.Close()
                    Next
                End SyncLock
            End Sub

            Public Function GetActiveStationConfig() As List(Of StationInfo)
                SyncLock mStations
                    Return New List(Of StationInfo)(mStations.Values)
                End SyncLock
            End Function

            Protected Overrides Sub ThreadMain()
                ' A stop closes the connection, so a read waiting on it ends.
                ThreadPool.RegisterWaitForSingleObject(StopEvent, Sub(state, timedOut) If mClient IsNot Nothing Then mClient.Close(), Nothing, -1, True)
                Do
                    Try
                        mClient = OpenConnection(mEndpoint)
                        Using reader As New StreamReader(mClient.GetStream())
                            Dim first As Boolean = True
                            Do
                                Dim line = reader.ReadLine()
                                If line Is Nothing Then Exit Do
                                HandleLine(line.Split(ControlChars.Tab), first)
                            Loop
                        End Using
                        RaiseEvent CoreConnectionStatusChanged(Me, False)
                    Catch ex As Exception
                    End Try
                Loop Until StopEvent.WaitOne(1000)
                If mClient IsNot Nothing Then mClient.Close()
            End Sub

            Private Sub HandleLine(f() As String, ByRef first As Boolean)
                Select Case f(0)
                    Case "STATION"
                        Dim stn As New StationInfo With {.StationName = f(1), .IPAddress = f(2), .DeviceType = f(3), .Enabled = CBool(f(4))}
                        stn.StnConfig.AlarmNotificationsActive = CBool(f(5))
                        stn.StnConfig.GroupName = f(6)
                        stn.StnConfig.DoNotMonitorAfterHours = CBool(f(7))
                        SyncLock mStations
                            mStations(stn.StationName) = stn
                        End SyncLock
                    Case "END"
                        ' The station list is complete: the connection is ready.
                        If first Then RaiseEvent CoreConnectionStatusChanged(Me, True)
                        first = False
                    Case "ADDED", "ACTIVE"
                        Dim stn As StationInfo = Nothing
                        SyncLock mStations
                            mStations.TryGetValue(f(1), stn)
                        End SyncLock
                        If stn IsNot Nothing Then RaiseEvent StationChanged(If(f(0) = "ADDED", StationEventType.AddedToConfiguration, StationEventType.WentActive), stn)
                    Case "DUPTAG"
                        RaiseEvent DuplicateTagProduced(New TagObservation With {.Timestamp = Date.Now, .StationName = f(1), .TagID = f(2)})
                End Select
            End Sub

        End Class

    End Namespace

End Namespace
