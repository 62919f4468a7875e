Namespace Utility
    ''' <summary>
    ''' A thread-safe first-in first-out queue: one thread enqueues, another waits for items.
    ''' ItemPresentEvent is set while the queue holds items.
    ''' </summary>
    Public Class BlockingQueue(Of T)
        Private ReadOnly mItems As New Queue(Of T)
        Private ReadOnly mCapacity As Integer
        Private ReadOnly mItemPresent As New System.Threading.ManualResetEvent(False)

        Public Sub New()
            Me.New(Integer.MaxValue)
        End Sub

        ''' <summary>
        ''' At most Capacity items are kept; when full, the oldest item is dropped.
        ''' </summary>
        Public Sub New(ByVal Capacity As Integer)
            mCapacity = Capacity
        End Sub

        Public ReadOnly Property ItemPresentEvent() As System.Threading.WaitHandle
            Get
                Return mItemPresent
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                SyncLock mItems
                    Return mItems.Count = 0
                End SyncLock
            End Get
        End Property

        Public Sub Enqueue(ByVal Item As T)
            SyncLock mItems
                If mItems.Count >= mCapacity Then mItems.Dequeue()
                mItems.Enqueue(Item)
                mItemPresent.Set()
            End SyncLock
        End Sub

        ''' <summary>
        ''' The oldest item; throws when the queue is empty.
        ''' </summary>
        Public Function Dequeue() As T
            SyncLock mItems
                Dim Item As T = mItems.Dequeue()
                If mItems.Count = 0 Then mItemPresent.Reset()
                Return Item
            End SyncLock
        End Function

        ''' <summary>
        ''' Waits up to Timeout_ms (-1: no limit) for an item.
        ''' </summary>
        Public Function TryDequeue(ByRef Item As T, ByVal Timeout_ms As Integer) As Boolean
            Dim Deadline As Date = Date.UtcNow.AddMilliseconds(Timeout_ms)
            Do
                SyncLock mItems
                    If mItems.Count > 0 Then
                        Item = Dequeue()
                        Return True
                    End If
                End SyncLock
                Dim Wait As Integer = If(Timeout_ms < 0, -1, CInt(Math.Max(0, (Deadline - Date.UtcNow).TotalMilliseconds)))
                If Not mItemPresent.WaitOne(Wait) Then
                    Item = Nothing
                    Return False
                End If
            Loop
        End Function
    End Class
End Namespace
