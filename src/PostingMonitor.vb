' Polls for a lapse in posting activity on a background thread and turns it into alarms.
' ThreadMain waits on the stop signal in 30-second slices and calls RunActivityCheck whenever a
' slice expires. That check either raises PostingActivityOutofRange with an observation built by
' GetNewObservation, or marks stored active timeout alarms as cleared. One shared instance exists,
' and GetInstance returns it.
Imports RenleTro
Imports RenleTro.Threading
Imports RenleTro.Logger

Imports CabineTRACKHostLibrary

Imports RenleTro.Database
Imports System.Threading
Imports RenleTro.Interfaces

Public Class PostingMonitor

    Inherits RenleTro.Threading.ThreadManager

    Public Overrides ReadOnly Property Name As String
        Get
            Return "PostingMonitor"
        End Get
    End Property

    ''' <summary>
    ''' Raised synchronously on the monitor thread, once per poll for as long as the lapse exceeds
    ''' the timeout.
    ''' </summary>
    Public Event PostingActivityOutofRange(sender As Object, AlarmObs As AlarmObservation)

    Private Shared ReadOnly Instance As New PostingMonitor

    Public Shared Function GetInstance() As PostingMonitor
        Return Instance
    End Function

    ''' <summary>The posting alarm: of the given alarm type, with the activity and minutes as its detail.</summary>
    Private Function GetNewObservation(Activity As String, AlarmType As AlarmObservation.ObservationType, Station As String,
                                       Observation As AlarmObservation.ObservationType, Minutes As Integer) As AlarmObservation
        Dim obs As New AlarmObservation(GroupArea.All, Station, Activity, Observation, Minutes)
        obs.AlarmType = AlarmType
        Return obs
    End Function

    Protected Overrides Sub ThreadMain()

        ' Only the stop signal is waited on, so WaitAny returns either its index or WaitTimeout.
        Dim [handles](0) As System.Threading.WaitHandle
        [handles](IDX_STOP) = StopRequested

        Dim PollingIntervalMS As Integer = 30000

        Dim WaitResult As Integer

        Dim Terminate As Boolean = False

        InitManager()

        ' A stop signaled mid-wait skips the check and is seen by the zero-timeout WaitOne on the
        ' next pass. The first check runs about 30 seconds after start.
        Do
            If StopRequested.WaitOne(0, False) Then
                Terminate = True
            Else

                WaitResult = WaitHandle.WaitAny([handles], PollingIntervalMS)

                If WaitResult = System.Threading.WaitHandle.WaitTimeout Then
                    Me.RunActivityCheck()
                End If

            End If

        Loop Until Terminate


    End Sub

    Protected Sub InitManager()

        Logger.Log(LogLevel.Debug, "Posting monitor manager initialized.")

    End Sub

    Protected Sub RunActivityCheck()

        Try
            Logger.Log(LogLevel.Debug, "Running posting monitor activity check.")

            Dim LastPostingTime As TimeSpan = DBManager.PostingInactivityTimespan()

            ' The comparison is strictly greater, in fractional minutes. With a timeout of 45, a
            ' 45:30 lapse (45.5) raises the alarm and reports CInt(45.5) = 46, since CInt rounds
            ' halves to even; exactly 45:00 takes the clearing branch.
            If LastPostingTime.TotalMinutes > App.Configuration.PostingActivityTimeout Then

                'We're activity timed out

                Logger.Log(LogLevel.Debug, "Posting monitor manages timeout detected ({0}), alarm posted.", LastPostingTime)

                'Raise posting took too long event....
                RaiseEvent PostingActivityOutofRange(Me, GetNewObservation("Posting", AlarmObservation.ObservationType.Posting_ActivityTimeoutManual, "", AlarmObservation.ObservationType.Alarm, CInt(LastPostingTime.TotalMinutes)))

            Else

                'Check for an old posting timeout alarm that's no longer critical

                Dim AlarmObs = DBManager.GetActiveAlarms()

                ' Runs on each in-range poll, so alarms clear on the first check after posting
                ' resumes.
                For Each obs In AlarmObs

                    ' Only observations of the timeout type are cleared.
                    If obs.AlarmType = AlarmObservation.ObservationType.Posting_ActivityTimeoutManual Then

                        obs.Cleared = True
                        obs.ClearedBy = ""
                        obs.TimeCleared = Now

                        DBManager.UpdateAlarmObservation(obs)
                        Logger.Log(LogLevel.Debug, "Cleared long posting activity alarm {0}.", obs)

                    End If

                Next

            End If

        Catch ex As Exception
            ' Failures, including those thrown by event handlers, are logged and swallowed so
            ' polling continues.
            Logger.Log(LogLevel.Error, "Posting monitor manager encountered the following exception: {0}.", ex)
            AWC.Reset()

        End Try


    End Sub

End Class
