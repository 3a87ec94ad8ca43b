''' <summary>
''' Stamps each item with the shared stopwatch's elapsed milliseconds when enqueued, and on dequeue
''' records how long the oldest item waited as Latency. Enqueue, Dequeue and Clear take the same
''' lock on the inner queue.
''' </summary>
Public Class VCBufferQueue(Of T)
    Inherits VCBase

    Private Structure BufferFrame
        Public ReceiveTimeMilliseconds As Long
        Public Buffer As T
    End Structure

    Private m_Queue As New Queue(Of BufferFrame)
    Private m_Clock As Stopwatch
    Private m_Latency As Long = 0L

    Public Sub New(clock As Stopwatch)
        m_Clock = clock
    End Sub

    Public ReadOnly Property Latency As Long
        Get
            Return m_Latency
        End Get
    End Property


    Public Sub Enqueue(a As Object)
        Dim bf As New BufferFrame
        bf.ReceiveTimeMilliseconds = m_Clock.ElapsedMilliseconds
        ' CType raises an exception if the argument cannot be converted to T, and nothing is
        ' queued in that case.
        bf.Buffer = CType(a, T)

        SyncLock m_Queue
            m_Queue.Enqueue(bf)
        End SyncLock
    End Sub

    Public Sub Clear()
        SyncLock m_Queue
            m_Queue.Clear()
        End SyncLock
    End Sub

    Public Function Dequeue() As T
        SyncLock m_Queue
            If (m_Queue.Count > 0) Then
                Dim bf As BufferFrame
                bf = m_Queue.Dequeue()
                ' For example, an item queued at 1200 ms and dequeued at 1250 ms sets Latency to
                ' 50 ms.
                m_Latency = (m_Clock.ElapsedMilliseconds - bf.ReceiveTimeMilliseconds)
                Return bf.Buffer
            End If

            ' On an empty queue this returns the default of T and leaves Latency at its previous
            ' value.
            Return Nothing
        End SyncLock
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return m_Queue.Count
        End Get
    End Property

End Class
