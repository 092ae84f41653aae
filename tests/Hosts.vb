Imports System.Configuration
Imports System.Net.Sockets

''' <summary>
''' Starts what the tests need: the SQL Server stand-in on a new data folder and aiosmtpd on 127.0.0.1:25.
''' </summary>
Public Class Hosts
    Implements IDisposable

    ''' <summary>
    ''' Shared, so every test class reads from the same mail folder; the GUID suffix keeps separate
    ''' runs from reading each other's mail. The folder is handed to the mail server in the
    ''' constructor and read back by Mails.
    ''' </summary>
    Public Shared ReadOnly MailDir As String = Path.Combine(Path.GetTempPath(), "ctm-mail-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Holds only the constructor's two servers; processes started through Run elsewhere are not
    ''' listed here and are not killed by Dispose.
    ''' </summary>
    Private ReadOnly Started As New List(Of Process)

    ''' <summary>
    ''' Both servers are launched before either port is awaited, so their start-ups overlap, and the
    ''' logger is set up only after the waits. WaitForPort discards WaitFor's result, so after 20
    ''' seconds the constructor goes on whether or not a port opened.
    ''' </summary>
    Public Sub New()
        ' A new folder name for each fixture instance; it is quoted on the command line so a temp
        ' path with spaces stays one argument.
        Dim data = Path.Combine(Path.GetTempPath(), "ctm-data-" & Guid.NewGuid().ToString("N"))
        Started.Add(Run("mono", $"SqlServerStandIn.exe 14330 Schema.sql ""{data}"""))
        Started.Add(Run("/usr/bin/python3", $"-m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox ""{MailDir}"""))
        WaitForPort(14330)
        WaitForPort(25)
        RenleTro.Logger.Init(New RenleTro.Logger.LogInitInfo(RenleTro.Logger.LogLevel.Info, SvcMain.EVENTLOGGER_SOURCE, SvcMain.EVENTLOGGER_LOGNAME))
    End Sub

    ''' <summary>
    ''' Without the shell, output can be redirected. Standard input is always redirected, which lets
    ''' a caller write commands to the process. The working directory is the test output folder, so
    ''' relative names such as Schema.sql resolve there.
    ''' </summary>
    Public Shared Function Run(fileName As String, arguments As String, Optional redirectOutput As Boolean = False) As Process
        Return Process.Start(New ProcessStartInfo(fileName, arguments) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = redirectOutput, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
    End Function

    ''' <summary>
    ''' Each poll opens a TCP connection to the loopback address and disposes it at once. A refused
    ''' connection throws SocketException, which counts as not ready; any other exception propagates
    ''' out of WaitFor.
    ''' </summary>
    Public Shared Sub WaitForPort(port As Integer)
        WaitFor(Function()
                    Try
                        Using New TcpClient("127.0.0.1", port)
                            Return True
                        End Using
                    Catch ex As SocketException
                        Return False
                    End Try
                End Function)
    End Sub

    Public Shared ReadOnly Property ProdConnectionString As String
        Get
            ' Read from the test assembly's configuration by its full settings key; SqlOn swaps
            ' the catalog name inside this string.
            Return ConfigurationManager.ConnectionStrings("CabineTRACK_Host_Monitor_Service.My.MySettings.ProdConnectionString").ConnectionString
        End Get
    End Property

    Public Shared Function Sql(text As String, ParamArray args() As Object) As Object
        Return SqlOn("CabineTRACK", text, args)
    End Function

    ''' <summary>Runs a statement on a catalog of the stand-in; @p0, @p1... are the arguments.</summary>
    Public Shared Function SqlOn(catalog As String, text As String, ParamArray args() As Object) As Object
        ' Each call opens its own connection, so statements never share a session or a
        ' transaction.
        Using conn As New SqlConnection(ProdConnectionString.Replace("CabineTRACK", catalog))
            conn.Open()
            Using cmd As New SqlCommand(text, conn)
                For i = 0 To args.Length - 1
                    ' Arguments are named by position: args(0) becomes @p0 and args(1) becomes
                    ' @p1. AddWithValue infers the SQL type from the .NET value, so a Date goes in
                    ' as a date-time.
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                ' Returns the first column of the first row, or Nothing when no rows come back, as
                ' with INSERT or DELETE; callers convert COUNT(*) results with CInt.
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>The mails aiosmtpd has received, each with its envelope recipients (X-RcptTo).</summary>
    Public Shared Function Mails() As List(Of String)
        ' The Mailbox handler stores mail in maildir layout, where newly delivered messages land
        ' in the "new" subfolder.
        Dim folder = Path.Combine(MailDir, "new")
        ' Before the first mail arrives the folder may not exist, so an empty list is returned
        ' instead of letting GetFiles throw.
        If Not Directory.Exists(folder) Then Return New List(Of String)
        Return Directory.GetFiles(folder).Select(Function(f) File.ReadAllText(f)).ToList()
    End Function

    Public Shared Function EventLogTexts() As List(Of String)
        ' Reads every entry of the log named by the service's constant, oldest first; the
        ' start/stop test compares positions in this order.
        Using log As New EventLog(SvcMain.EVENTLOGGER_LOGNAME)
            Return log.Entries.Cast(Of EventLogEntry).Select(Function(e) e.Message).ToList()
        End Using
    End Function

    ''' <summary>
    ''' The condition is tested before the first pause, so one that already holds returns True at
    ''' once. Otherwise it is retried every 200 ms and gives False once a check fails after the
    ''' deadline. With the default 20 seconds that is about 100 checks.
    ''' </summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > until Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Only the two servers are killed. HasExited is checked first because Kill throws on a process
    ''' that has already ended.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In Started
            If Not p.HasExited Then p.Kill()
        Next
    End Sub

End Class

''' <summary>
''' xUnit makes one Hosts for all classes marked Collection("hosts") and disposes it after the last
''' of them. Classes in one collection run one after another, never in parallel.
''' </summary>
<CollectionDefinition("hosts")>
Public Class HostsCollection
    Implements ICollectionFixture(Of Hosts)
End Class
