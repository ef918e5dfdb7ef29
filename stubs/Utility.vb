' A working replacement, written for this project, of the NorthernApex.Utility library.
Namespace NorthernApex.Utility

    ''' <summary>
    ''' A thread-safe queue of at most Capacity items. WaitHandle is signalled exactly while the
    ''' queue holds items.
    ''' </summary>
    Public Class BlockingQueue(Of T)
        Private ReadOnly mItems As New Queue(Of T)
        Private ReadOnly mCapacity As Integer
        Private ReadOnly mHasItems As New ManualResetEvent(False)

        Public Sub New(Capacity As Integer)
            mCapacity = Capacity
        End Sub

        Public ReadOnly Property WaitHandle As WaitHandle
            Get
                Return mHasItems
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                SyncLock mItems
                    Return mItems.Count = 0
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Waits while Capacity items are queued.
        ''' </summary>
        Public Sub Enqueue(Item As T)
            SyncLock mItems
                While mItems.Count >= mCapacity
                    Monitor.Wait(mItems)
                End While
                mItems.Enqueue(Item)
                mHasItems.Set()
                Monitor.PulseAll(mItems)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Waits while the queue is empty.
        ''' </summary>
        Public Function Dequeue() As T
            SyncLock mItems
                While mItems.Count = 0
                    Monitor.Wait(mItems)
                End While
                Dim Item As T = mItems.Dequeue()
                If mItems.Count = 0 Then
                    mHasItems.Reset()
                End If
                Monitor.PulseAll(mItems)
                Return Item
            End SyncLock
        End Function
    End Class

End Namespace
