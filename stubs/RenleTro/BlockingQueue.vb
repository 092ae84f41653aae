' Replacement of the maker's framework (not the maker's code): a bounded queue with a wait handle.
Namespace Utility

    Public Class BlockingQueue(Of T)
        Private ReadOnly mItems As New Queue(Of T)
        Private ReadOnly mCapacity As Integer
        Private ReadOnly mHasItems As New ManualResetEvent(False)

        Public Sub New(Capacity As Integer)
            mCapacity = Capacity
        End Sub

        ''' <summary>Signalled while items wait.</summary>
        Public ReadOnly Property WaitHandle As WaitHandle
            Get
                Return mHasItems
            End Get
        End Property

        Public Shared Widening Operator CType(Queue As BlockingQueue(Of T)) As WaitHandle
            Return Queue.mHasItems
        End Operator

        Public ReadOnly Property Count As Integer
            Get
                SyncLock mItems
                    Return mItems.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property IsFull As Boolean
            Get
                Return Count >= mCapacity
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Count = 0
            End Get
        End Property

        Public Function Contains(Item As T) As Boolean
            SyncLock mItems
                Return mItems.Contains(Item)
            End SyncLock
        End Function

        ''' <summary>Waits for room, at most TimeoutMs; False when the queue stayed full.</summary>
        Public Function Enqueue(Item As T, Optional TimeoutMs As Integer = Timeout.Infinite) As Boolean
            Dim watch = Stopwatch.StartNew()
            SyncLock mItems
                Do While mItems.Count >= mCapacity
                    Dim left As Integer = If(TimeoutMs = Timeout.Infinite, Timeout.Infinite, CInt(Math.Max(0, TimeoutMs - watch.ElapsedMilliseconds)))
                    If left = 0 OrElse Not Monitor.Wait(mItems, left) Then
                        If mItems.Count >= mCapacity Then Return False
                    End If
                Loop
                mItems.Enqueue(Item)
                mHasItems.Set()
                Monitor.PulseAll(mItems)
            End SyncLock
            Return True
        End Function

        ''' <summary>Waits for an item and takes it.</summary>
        Public Function Dequeue() As T
            SyncLock mItems
                Do While mItems.Count = 0
                    Monitor.Wait(mItems)
                Loop
                Dim item = mItems.Dequeue()
                If mItems.Count = 0 Then mHasItems.Reset()
                Monitor.PulseAll(mItems)
                Return item
            End SyncLock
        End Function

    End Class

End Namespace
