' Runs a background thread that deletes old rows from the event log, tag observation log and alarm
' tables in batches. InitManager loads the retention days and arms a one-shot timer for one
' minute; the timer's Elapsed handler only signals PurgeDoneEvent, and ThreadMain's wait loop
' answers by calling PurgeTables on its own thread. PurgeTables runs PurgeTable once per
' configured statement, then re-arms the timer for the next 03:00. UpdateConfig signals the same
' loop to reload retention days, so reloads and purges run one at a time on that thread.
Imports System.Threading
Imports RenleTro.Threading
Imports RenleTro.Logger
Imports App.Holders

Public Class DatabasePurgeManager
    Inherits ThreadManager

    Public Overrides ReadOnly Property Name As String
        Get
            Return "DatabasePurgeManager"
        End Get
    End Property

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Created when the type is initialized; GetInstance hands out this one shared object.
    ''' </summary>
    Private Shared ReadOnly Instance As New DatabasePurgeManager

    Public Shared Function GetInstance() As DatabasePurgeManager
        Return Instance
    End Function

    Private PurgeTimer As Timers.Timer
    Private PurgeEnabled As Boolean = False
    ''' <summary>
    ''' Starts set in InitManager, is reset for the span of PurgeTables, and is set again
    ''' afterwards, so ShutdownManager's wait returns at once when no purge is in progress.
    ''' </summary>
    Private PurgeIdleEvent As ManualResetEvent
    Private UpdateConfigEvent As New AutoResetEvent(False)
    Private PurgeDoneEvent As New AutoResetEvent(False)
    ''' <summary>
    ''' Maps each delete statement to its retention in days; it is keyed by SQL text, so PurgeTables
    ''' visits the statements in the sort order of that text.
    ''' </summary>
    Private PurgeConfig As New SortedList(Of String, Integer)

    Private Const SQL_PurgeEventLog As String = "DELETE TOP (@batch) EventLog WHERE Timestamp < @purgeDate SELECT @rowCnt=@@ROWCOUNT"
    Private Const SQL_PurgeTagObservationLog As String = "DELETE TOP (@batch) TagObservationLog WHERE Timestamp < @purgeDate SELECT @rowCnt=@@ROWCOUNT"
    Private Const SQL_PurgeAlarms As String = "DELETE TOP (@batch) Alarms WHERE TimeCleared < @purgeDate SELECT @rowCnt=@@ROWCOUNT"

    Public Sub UpdateConfig()
        Me.UpdateConfigEvent.Set()
    End Sub


#Region "Thread Management"
    Protected Overrides Sub ThreadMain()

        LogTrace(Me)
        InitManager()

        ' The array order fixes the index that WaitAny returns and that the Select Case below
        ' matches.
        Dim Ev(2) As WaitHandle
        Ev(0) = ShutdownEvent(Me)
        Ev(1) = UpdateConfigEvent
        Ev(2) = PurgeDoneEvent

        Dim Which As Integer

        ' Each pass checks for shutdown for up to one second, then blocks in WaitAny until one of
        ' the three events is signalled.
        Do Until ShutdownEvent(Me).WaitOne(1000, False)
            Which = WaitHandle.WaitAny(Ev)
            Select Case Which
                Case WaitHandle.WaitTimeout
                    'Nothing to do
                Case 0
                    'ShuttingDownEvent 
                Case 1
                    'UpdateConfigEvent
                    Call LoadConfig()
                Case 2
                    'PurgeDoneEvent
                    Call PurgeTables()
            End Select
        Loop

        ShutdownManager()
        LogTraceExit(Me)

    End Sub

    Protected Sub InitManager()
        LogMessage(LogLevel.Info, "Initializing thread manager")

        Call LoadConfig()

        PurgeIdleEvent = New ManualResetEvent(True)

        ' The first purge runs one minute after start; with AutoReset off the timer fires once,
        ' and PurgeTables must set a new interval and enable it again.
        PurgeTimer = New Timers.Timer(60000)
        PurgeTimer.AutoReset = False
        AddHandler PurgeTimer.Elapsed, AddressOf OnPurgeInterval
        PurgeTimer.Enabled = True

    End Sub

    Protected Sub ShutdownManager()
        LogMessage(LogLevel.Info, "Shutting down thread manager")

        PurgeIdleEvent.WaitOne()

    End Sub
#End Region

#Region "Timer Tick Event thread"
    Private Sub LoadConfig()
        ' Clearing first is needed because Add throws on a key already present, so a second load
        ' would fail.
        PurgeConfig.Clear()
        PurgeConfig.Add(SQL_PurgeEventLog,
                        App.Configuration.EventLogPurgeDays)
        PurgeConfig.Add(SQL_PurgeTagObservationLog,
                        App.Configuration.TagObservationLogPurgeDays)
        PurgeConfig.Add(SQL_PurgeAlarms,
                        App.Configuration.AlarmsPugeDays)
    End Sub

    Private Sub PurgeTables()
        PurgeIdleEvent.Reset()

        PurgeEnabled = True
        Dim pd As DateTime
        Using conn As New SqlClient.SqlConnection(MonitorConfigLoader.GetPrimaryConnectionString())
            For Each kvp As KeyValuePair(Of String, Integer) In PurgeConfig
                ' The cutoff is measured from the moment of the call: with 30 days, a purge at
                ' 03:00 on the 31st deletes rows older than 03:00 on the 1st. PurgeTable closes
                ' the connection in its Finally, so each later call reopens it.
                PurgeTable(conn, kvp.Key, 1000, Now.AddDays(-kvp.Value))
            Next
        End Using

        'Schedule the next purge
        Dim tse As TimeSpan = DateTime.Now.TimeOfDay
        ' At 14:30 the time is past 03:00, so the next purge is tomorrow at 03:00, 12.5 hours or
        ' 45,000,000 ms away; at 02:00 it is today at 03:00, 3,600,000 ms away.
        If tse.CompareTo(New TimeSpan(3, 0, 0)) >= 0 Then
            'Tomorrow at the purge time
            pd = DateTime.Now.AddDays(1).Date.AddHours(3)
        Else
            'Today at the purge time
            pd = DateTime.Now.Date.AddHours(3)
        End If

        PurgeTimer.Interval = pd.Subtract(DateTime.Now).TotalMilliseconds
        PurgeTimer.Enabled = True
        PurgeIdleEvent.Set()
        PurgeEnabled = False

    End Sub

    Private Sub OnPurgeInterval(sender As Object, e As Timers.ElapsedEventArgs)
        'All this does is set the event
        PurgeDoneEvent.Set()
    End Sub
#End Region

    ''' <summary>
    ''' Returns True only when every batch for the statement has committed; any error is logged and
    ''' gives False, and the connection is closed whether or not it succeeded.
    ''' </summary>
    Public Shared Function PurgeTable(Source As IDbConnection,
                                      DeleteSqlCmd As String,
                                      BatchCount As Integer,
                                      PurgeDate As Date) As Boolean

        Dim Ret As Boolean = False
        Try
            'Build the command for deleting the rows
            If Source.State = ConnectionState.Closed Then
                Source.Open()
            End If

            Dim cmd As IDbCommand = Source.CreateCommand
            cmd.CommandText = DeleteSqlCmd

            Dim BatchParm As IDbDataParameter = cmd.CreateParameter
            BatchParm.ParameterName = "@batch"
            BatchParm.Value = BatchCount

            Dim PurgeParm As IDbDataParameter = cmd.CreateParameter
            With PurgeParm
                .ParameterName = "@purgeDate"
                .DbType = DbType.DateTime
                .Value = PurgeDate
            End With

            Dim rowCnt As IDbDataParameter = cmd.CreateParameter
            With rowCnt
                .ParameterName = "@rowCnt"
                .Direction = ParameterDirection.Output
                ' The statement assigns @rowCnt from @@ROWCOUNT after each delete, so this
                ' starting value is replaced on each execution.
                .Value = BatchCount
            End With

            cmd.Parameters.Add(BatchParm)
            cmd.Parameters.Add(PurgeParm)
            cmd.Parameters.Add(rowCnt)
            Dim RowsDeleted As Integer = BatchCount

            'Start a transaction
            Dim tx As IDbTransaction = Source.BeginTransaction
            Try
                cmd.Transaction = tx
                ' Runs at least once because RowsDeleted starts at BatchCount, and repeats while a
                ' batch removes exactly BatchCount rows. With 2,500 old rows and 1,000 per batch
                ' it deletes 1,000, 1,000 and 500, then stops.
                Do Until RowsDeleted <> BatchCount

                    cmd.ExecuteNonQuery()

                    ' A null output counts as zero rows, which differs from BatchCount and ends
                    ' the loop.
                    RowsDeleted = CInt(If(rowCnt.Value, 0))

                Loop

                ' All batches for one table share this transaction, so a failure in any batch
                ' rolls back every row deleted earlier in the same call.
                tx.Commit()
                Ret = True
            Catch ex As Exception
                Log(LogLevel.Error_Err, "{0}", ex)

                Try
                    tx.Rollback()
                Catch ex2 As Exception
                    Log(LogLevel.Error_Err, "{0}", ex2)
                End Try

            End Try


        Catch ex As Exception
            Log(LogLevel.Error_Err, "{0}", ex)
        Finally
            Source.Close()
        End Try

        Return Ret

    End Function


End Class
