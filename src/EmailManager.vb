' Runs a background thread that mails alarm observations queued by other code. Callers hand alarms
' to EmailAlarm, which adds each one to a bounded blocking queue unless it is already there. The
' thread waits on two handles: the manager itself, which the loop treats as its close signal, and
' the queue. When the queue signals, the thread drains it and mails each alarm, first to the level
' 1 list and later to the level 2 list, then writes the alarm back through DBManager.
' RegisterQueueForChanges starts the thread and UnregisterQueueForChanges stops it.
Imports System.Collections.Concurrent
Imports System.Net.Mail
Imports System.Threading
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports CabineTRACKHostLibrary

'---------------------------------------------------------
'Email Processing Thread
'---------------------------------------------------------
Public Class EmailManager
    Inherits RenleTro.Threading.ThreadManager

    Private oEmailQueue As BlockingQueue(Of AlarmObservation)
    Private Shared ReadOnly Instance As New EmailManager

    Public Shared Function GetEmailManager() As EmailManager
        Return Instance
    End Function

    ''' <summary>Starts the thread that mails the queued alarms.</summary>
    Public Sub RegisterQueueForChanges()
        Start()
    End Sub

    Public Sub UnregisterQueueForChanges()
        [Stop](5000)
    End Sub

    Public Sub New()
        oEmailQueue = New BlockingQueue(Of AlarmObservation)(1080) 'support 18 hours of alarms at 1 minute update rate
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Alert Email Manager"
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the alarm was queued. An alarm already in the queue is logged at
    ''' debug level and gives False, so the same alarm is not mailed twice from one backlog.
    ''' </summary>
    Public Function EmailAlarm(Alarm As AlarmObservation) As Boolean
        If Not oEmailQueue.Contains(Alarm) Then
            oEmailQueue.Enqueue(Alarm)
            Return True
        Else
            Log(LogLevel.DEBUG, "Alarm {0} already queued", Alarm.Tag)
        End If

        Return False

    End Function

    Protected Overrides Sub ThreadMain()
        Dim eventList(1) As WaitHandle
        eventList(0) = Me
        eventList(1) = oEmailQueue

        Dim index As Integer
        Dim bDone As Boolean = False

        Log(LogLevel.INFO, "Email manager started")

        Do

            Try
                ' The close handle is checked on its own for 500 ms before the combined wait. A
                ' pending close therefore ends the loop even when alarms are waiting.
                If eventList(0).WaitOne(500, False) Then
                    'Thread was notified
                    bDone = True
                Else

                    ' If both handles are signalled, WaitAny reports the lower index, so close
                    ' wins over the queue. A 30 second timeout just starts the next pass of the
                    ' loop.
                    index = WaitHandle.WaitAny(eventList, 30000)

                    Select Case index
                        Case WaitHandle.WaitTimeout

                        Case 0 'Close Event
                            bDone = True
                        Case 1 'New Alarm
                            ProcessEmailQueue()
                    End Select

                End If
            Catch ex As Exception
                ' The exception is logged and the loop goes on, so one failed send does not end
                ' the thread.
                Log(LogLevel.ERROR, "An error occurred in the email manager thread: {0}", ex)
            End Try

        Loop While bDone = False


    End Sub

    Protected Sub InitManager()
        Log(LogLevel.INFO, "Initializing core connection.")

    End Sub

    Private Sub ProcessEmailQueue()
        ' Drains the whole backlog in one pass, one mail per alarm, until Count reaches zero.
        Do While oEmailQueue.Count > 0
            ProcessEmail(oEmailQueue.Dequeue)
        Loop
    End Sub

    Private Sub ProcessEmail(cAlarm As AlarmObservation)
        Dim composer As New MailComposer(App.Configuration.SMTPHost, App.Configuration.EmailFromAdrs)

        ' The first send of an alarm goes to the level 1 list. Any later send of the same object
        ' goes to the level 2 list. The flag is set before Send, so it is already set if the send
        ' throws.
        If cAlarm.Level1Notified = False Then
            composer.ToAddresses = App.Configuration.EmailLevel1Addresses
            cAlarm.Level1Notified = True
        Else
            composer.ToAddresses = App.Configuration.EmailLevel2Addresses
            cAlarm.Level2Notified = True
        End If

        composer.Subject = AlarmObservation.GetEmailSubjectText(cAlarm)
        composer.Body = AlarmObservation.GetEmailBodyText(cAlarm)

        ' Using disposes both the client and the message once the send returns or throws.
        Using smtp = composer.CreateSmtpClient(), message = composer.CreateMailMessage()
            smtp.Send(message)
        End Using
        ' The database is updated only after Send returns without an exception.
        DBManager.UpdateAlarmObservation(cAlarm)

    End Sub

    Private NotInheritable Class MailComposer
        Public Host As String = "localhost"
        Public FromAddress As String = "monitor.service@localhost.local"
        Public ToAddresses As String
        Public Subject As String
        Public Body As String

        Public Sub New(smtpHost As String, sendFrom As String)
            Me.Host = smtpHost
            Me.FromAddress = sendFrom
        End Sub

        Public Sub New(smtpHost As String, sendFrom As String, sendTo As String, mailSubject As String, mailBody As String)
            Me.New(smtpHost, sendFrom)
            Me.ToAddresses = sendTo
            Me.Subject = mailSubject
            Me.Body = mailBody
        End Sub

        Protected Friend Function CreateSmtpClient() As SmtpClient
            ' Authenticates to the SMTP host with the default network credentials of the account
            ' the process runs under.
            Return New SmtpClient(Host) With {.Credentials = Net.CredentialCache.DefaultNetworkCredentials}
        End Function

        Protected Friend Function CreateMailMessage() As MailMessage
            Return New MailMessage(FromAddress, ToAddresses, Subject, Body)
        End Function
    End Class
End Class
