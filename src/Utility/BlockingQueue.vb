Option Strict On
Imports System.Threading

Namespace Utility
''' <summary>
''' A thread-safe queue. WaitDequeue is signalled while the queue holds items.
''' </summary>
Public Class BlockingQueue(Of T)

    ''' <summary>
    ''' Guarded by SyncLock on itself; every read or change of the queue's contents locks it.
    ''' </summary>
    Private ReadOnly mItems As Queue(Of T)
    ''' <summary>
    ''' Kept set while the queue holds at least one item and reset when the last item is taken, so
    ''' waiting on it means waiting for data.
    ''' </summary>
    Private ReadOnly mHasItems As New ManualResetEvent(False)

    Public Sub New()
        mItems = New Queue(Of T)
    End Sub

    Public Sub New(ByVal Capacity As Integer)
        mItems = New Queue(Of T)(Capacity)
    End Sub

    Public Sub Enqueue(ByVal Item As T)
        SyncLock mItems
            mItems.Enqueue(Item)
            mHasItems.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Throws if the queue is empty (Queue.Dequeue throws InvalidOperationException).
    ''' </summary>
    Public Function Dequeue() As T
        SyncLock mItems
            Dim Item As T = mItems.Dequeue()
            If mItems.Count = 0 Then mHasItems.Reset()
            Return Item
        End SyncLock
    End Function

    ''' <summary>
    ''' Waits up to <paramref name="Timeout_ms"/> (-1 = for ever) for an item; False on time-out.
    ''' </summary>
    Public Function TryDequeue(ByRef Item As T, ByVal Timeout_ms As Integer) As Boolean
        ' Not used when Timeout_ms is negative, because the wait is then infinite.
        Dim Deadline As DateTime = DateTime.Now.AddMilliseconds(Timeout_ms)
        Do
            SyncLock mItems
                If mItems.Count > 0 Then
                    ' Dequeue takes the same lock again; Monitor locks are re-entrant, so this
                    ' does not block.
                    Item = Dequeue()
                    Return True
                End If
            End SyncLock
            Dim Wait As Integer = Timeout.Infinite
            ' Time left before the deadline, never below zero; for example, Timeout_ms 500 with
            ' 200 ms already spent gives a wait of about 300.
            If Timeout_ms >= 0 Then Wait = Math.Max(0, CInt((Deadline - DateTime.Now).TotalMilliseconds))
            ' Another thread may take the item between the wake-up and the lock, so the loop
            ' checks again.
            If Not mHasItems.WaitOne(Wait) Then Return False
        Loop
    End Function

    Public ReadOnly Property IsEmpty As Boolean
        Get
            SyncLock mItems
                Return mItems.Count = 0
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' A signal does not reserve an item, so a waiter should still use TryDequeue.
    ''' </summary>
    Public ReadOnly Property WaitDequeue As WaitHandle
        Get
            Return mHasItems
        End Get
    End Property

End Class
End Namespace
