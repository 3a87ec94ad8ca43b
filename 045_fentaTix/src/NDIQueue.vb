' Runs a fixed pool of background threads that raise ProcessSource once for each queued NDISource.
' Add enqueues a source and wakes a worker through the shared AutoResetEvent. A woken worker
' drains the queue until it is empty, moving each source into m_Processing while its handler runs.
' m_Queue serves as the lock for both collections, so Add refuses a source whose IP address is
' already waiting or in progress. Dispose sets m_Exit and signals the event to stop the workers.
Imports fentaTix.NDI

Friend Class NDIQueue
    Implements IDisposable

    Private m_Queue As Queue(Of NDISource)
    Private m_Threads() As Threading.Thread
    Private m_Event As Threading.AutoResetEvent

    Private m_Exit As Boolean = False

    ''' <summary>
    ''' Holds the sources whose handler is running; Add checks it so a source is not queued again
    ''' while it is being processed.
    ''' </summary>
    Private m_Processing As List(Of NDISource)

    Public Event ProcessSource(sender As Object, e As NDIQueueEventArgs)

    Public Sub New(ByVal threads As Integer)
        m_Queue = New Queue(Of NDISource)
        m_Processing = New List(Of NDISource)

        m_Event = New Threading.AutoResetEvent(False)
        ' threads is the pool size, and ReDim to threads - 1 gives exactly that many workers.
        ReDim m_Threads(threads - 1)

        For i As Integer = 0 To m_Threads.Count - 1
            m_Threads(i) = New Threading.Thread(AddressOf _Thread)
            ' Background threads do not keep the process alive when it exits.
            m_Threads(i).IsBackground = True
            m_Threads(i).Start()
        Next
    End Sub

    Public Function Add(ByVal s As NDISource) As Boolean
        SyncLock m_Queue
            For Each qs As NDISource In m_Queue
                If qs.IPAddress = s.IPAddress Then
                    Return False
                End If
            Next
            For Each qs As NDISource In m_Processing
                If qs.IPAddress = s.IPAddress Then
                    Return False
                End If
            Next

            m_Queue.Enqueue(s)
        End SyncLock

        ' The event is signalled outside the lock. An AutoResetEvent wakes a single waiting
        ' worker, which then keeps dequeuing until the queue is empty.
        m_Event.Set()
        Return True
    End Function

    Private Sub _Thread(ByVal e As Threading.AutoResetEvent)
        Try
            While Not m_Exit
                m_Event.WaitOne()

                While Not m_Exit
                    Dim _s As NDISource = Nothing

                    SyncLock m_Queue
                        If (m_Queue.Count > 0) Then
                            _s = m_Queue.Dequeue
                            m_Processing.Add(_s)
                        End If
                    End SyncLock

                    If (_s Is Nothing) Then
                        Exit While
                    End If

                    Dim args As New NDIQueueEventArgs
                    args.Source = _s
                    Try
                        ' Handler exceptions are caught and logged so one failing source does not
                        ' end the worker. The source is still removed from m_Processing below.
                        RaiseEvent ProcessSource(Me, args)
                    Catch ex As Exception
                        Console.WriteLine("NDIQueueError: " + ex.ToString)
                    End Try

                    SyncLock m_Queue
                        If (m_Processing.Contains(_s)) Then
                            m_Processing.Remove(_s)
                        End If
                    End SyncLock
                End While
            End While
            ' Pass the exit wake-up on to the next waiting worker.
            m_Event.Set()
        Catch ex As Exception
            Console.WriteLine("NDIQueueError: " + ex.ToString)
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' m_Exit is set before the signal so that the woken worker sees it and leaves both
                ' loops.
                m_Exit = True
                If (m_Event IsNot Nothing) Then
                    m_Event.Set()
                End If

                If (m_Queue IsNot Nothing) Then
                    SyncLock m_Queue
                        ' Clearing drops the sources that have not started yet; handlers already
                        ' running are not interrupted.
                        m_Queue.Clear()
                    End SyncLock
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

Friend Class NDIQueueEventArgs
    Inherits EventArgs

    Public Source As NDISource
End Class
