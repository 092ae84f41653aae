' Replacement of the maker's framework (not the maker's code): a worker thread with one stop signal.
Namespace Threading

    Public MustInherit Class ThreadManager
        Public Const IDX_STOP As Integer = 0

        Private ReadOnly mStop As New ManualResetEvent(False)
        Private mThread As Thread
        Private Shared ReadOnly Children As New List(Of ThreadManager)
        Private Shared ReadOnly Timers As New List(Of System.Timers.Timer)

        Public Overridable ReadOnly Property Name As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        Protected MustOverride Sub ThreadMain()

        ' One stop signal, under each name the managers use.
        Protected ReadOnly Property StopEvent As WaitHandle
            Get
                Return mStop
            End Get
        End Property

        Protected ReadOnly Property StopRequested As WaitHandle
            Get
                Return mStop
            End Get
        End Property

        Protected ReadOnly Property ManagedMRE As WaitHandle
            Get
                Return mStop
            End Get
        End Property

        Protected ReadOnly Property ExecutionSerializerWaitHandle As WaitHandle
            Get
                Return mStop
            End Get
        End Property

        Protected Shared Function ShutdownEvent(Manager As ThreadManager) As WaitHandle
            Return Manager.mStop
        End Function

        Public Shared Widening Operator CType(Manager As ThreadManager) As WaitHandle
            Return Manager.mStop
        End Operator

        ''' <summary>Runs ThreadMain on its own thread; a manager already running is left alone.</summary>
        Public Sub Start()
            SyncLock mStop
                If mThread IsNot Nothing AndAlso mThread.IsAlive Then Return
                mStop.Reset()
                mThread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = Name}
                mThread.Start()
            End SyncLock
        End Sub

        Private Sub Run()
            Try
                ThreadMain()
            Catch ex As Exception
                Logger.Log(Logger.LogLevel.Error, "{0}: {1}", Name, ex)
            End Try
        End Sub

        ''' <summary>Signals the stop and waits for the thread; True when it has ended.</summary>
        Public Function [Stop](TimeoutMs As Integer) As Boolean
            mStop.Set()
            Dim t = mThread
            Return t Is Nothing OrElse t.Join(TimeoutMs)
        End Function

        Public Shared Sub AddThread(Manager As ThreadManager)
            SyncLock Children
                If Not Children.Contains(Manager) Then Children.Add(Manager)
            End SyncLock
            Manager.Start()
        End Sub

        ''' <summary>Keeps the timer so that shutdown stops it; the timer is not enabled here.</summary>
        Public Shared Sub RegisterTimer(Timer As System.Timers.Timer, StopAtShutdown As Boolean)
            If StopAtShutdown Then
                SyncLock Timers
                    Timers.Add(Timer)
                End SyncLock
            End If
        End Sub

        Public Shared Function ThreadShutdownComplete(TimeoutMs As Integer, ParamArray Managers() As ThreadManager) As Boolean
            SyncLock Timers
                For Each t In Timers
                    t.Enabled = False
                Next
                Timers.Clear()
            End SyncLock
            Dim allStopped As Boolean = True
            For Each m In Managers
                If m IsNot Nothing Then allStopped = m.Stop(TimeoutMs) And allStopped
            Next
            Return allStopped
        End Function

        Protected Sub LogMessage(Level As Logger.LogLevel, Message As String)
            Logger.Log(Level, "{0}: {1}", Name, Message)
        End Sub

        Protected Sub AddToLog(Level As Logger.LogLevel, Format As String, Args() As Object)
            Logger.Log(Level, "{0}: {1}", Name, String.Format(Format, Args))
        End Sub

    End Class

End Namespace
