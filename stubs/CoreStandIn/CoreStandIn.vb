' Stand-in for the CabineTRACK core queue service, not the service: it commands no station. It listens on
' 127.0.0.1, sends each client the station list of a plain data file, then the events typed on its input.
' Usage: CoreStandIn.exe <port> <stations file>
' Stations file: a station a line, tab separated: name, IP address, device type, enabled, alarm notifications
' active, group name, do not monitor after hours (True/False).
' Input lines: "added <name>" (the file is read again first), "active <name>", "duptag <station> <tag id>".
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module CoreStandIn

    Private ReadOnly Clients As New List(Of StreamWriter)
    Private StationsFile As String

    Sub Main(args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 7750)
        StationsFile = If(args.Length > 1, args(1), "stations.txt")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Thread(Sub() Accept(listener)) With {.IsBackground = True}
        acceptor.Start()
        Console.WriteLine("Core queue service stand-in on 127.0.0.1:{0}", port)
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing Then Thread.Sleep(Timeout.Infinite)
            Dim words = line.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length < 2 Then Continue Do
            Select Case words(0).ToLowerInvariant()
                Case "added"
                    Broadcast(StationLines().Concat({"ADDED" & vbTab & words(1)}))
                Case "active"
                    Broadcast({"ACTIVE" & vbTab & words(1)})
                Case "duptag"
                    If words.Length > 2 Then Broadcast({"DUPTAG" & vbTab & words(1) & vbTab & words(2)})
            End Select
        Loop
    End Sub

    Private Sub Accept(listener As TcpListener)
        Do
            Dim writer As New StreamWriter(listener.AcceptTcpClient().GetStream()) With {.AutoFlush = True}
            SyncLock Clients
                Clients.Add(writer)
            End SyncLock
            Broadcast(StationLines().Concat({"END"}), writer)
        Loop
    End Sub

    Private Function StationLines() As IEnumerable(Of String)
        Return From line In File.ReadAllLines(StationsFile) Where line.Trim() <> "" Select "STATION" & vbTab & line
    End Function

    ''' <summary>Sends the lines to one client, or to all; a client that is gone is dropped.</summary>
    Private Sub Broadcast(lines As IEnumerable(Of String), Optional only As StreamWriter = Nothing)
        SyncLock Clients
            For Each client In Clients.ToList()
                If only IsNot Nothing AndAlso client IsNot only Then Continue For
                Try
                    For Each line In lines
                        client.WriteLine(line)
                    Next
                Catch ex As IOException
                    Clients.Remove(client)
                End Try
            Next
        End SyncLock
    End Sub

End Module
