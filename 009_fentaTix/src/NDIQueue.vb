''' <summary>
''' NDIQueue runs a fixed pool of background worker threads that take sources from a FIFO queue and
''' pass each one to the ProcessSource handlers, which report success through the args' Result
''' field. Add rejects a source whose IP address is already queued, being processed, or failed
''' within the last 60 seconds. All three collections are guarded by locking the queue object. An
''' auto-reset event wakes one worker per signal. Dispose sets the exit flag, wakes a worker and
''' drops pending sources.
''' </summary>
Class NDIQueueEventArgs
    Inherits EventArgs
    Public Source As NDI.NDISource
    Public Result As Boolean
    Public NextCheck As Date
End Class

Class NDIQueue
    Implements IDisposable
    ''' <summary>
    ''' Also serves as the lock for m_Processing and m_Delayed.
    ''' </summary>
    Private m_Queue As Queue(Of NDI.NDISource)
    Private m_Threads() As Threading.Thread
    Private m_Event As Threading.AutoResetEvent
    Private m_Exit As Boolean = False
    Private m_Processing As List(Of NDI.NDISource)
    ''' <summary>
    ''' Holds failed attempts; an entry leaves this list only when Add finds its NextCheck has
    ''' passed.
    ''' </summary>
    Private m_Delayed As List(Of NDIQueueEventArgs)

    Public Event ProcessSource(sender As Object, e As NDIQueueEventArgs)

    ''' <summary>
    ''' Workers start at once; a count of 0 gives an empty array and no workers.
    ''' </summary>
    Public Sub New(threads As Integer)
        Me.m_Queue = New Queue(Of NDI.NDISource)
        Me.m_Delayed = New List(Of NDIQueueEventArgs)
        Me.m_Processing = New List(Of NDI.NDISource)

        Me.m_Event = New Threading.AutoResetEvent(False)
        ReDim Me.m_Threads(threads - 1)

        For i As Integer = 0 To Me.m_Threads.Count - 1
            Me.m_Threads(i) = New Threading.Thread(AddressOf _Thread)
            Me.m_Threads(i).IsBackground = True
            Me.m_Threads(i).Start()
        Next
    End Sub

    ''' <summary>
    ''' Duplicates are matched by IPAddress alone. For example, if a failed entry has NextCheck
    ''' 10:01:00, an Add at 10:00:30 returns False, while an Add at 10:01:05 removes that entry and
    ''' enqueues the source.
    ''' </summary>
    Public Function Add(ByVal s As NDI.NDISource) As Boolean
        SyncLock Me.m_Queue
            For Each _s In Me.m_Queue
                If _s.IPAddress = s.IPAddress Then
                    Return False
                End If
            Next

            For Each _s In Me.m_Processing
                If _s.IPAddress = s.IPAddress Then
                    Return False
                End If
            Next

            For Each dq As NDIQueueEventArgs In Me.m_Delayed
                If dq.Source.IPAddress = s.IPAddress Then
                    If dq.NextCheck > Now Then
                        Return False
                    Else
                        ' Exit For right after Remove keeps the enumerator from advancing over the
                        ' modified list.
                        Me.m_Delayed.Remove(dq)
                        Exit For
                    End If
                End If
            Next

            Me.m_Queue.Enqueue(s)
        End SyncLock

        ' Signalled outside the lock; a worker drains the whole queue per wake, so several Adds
        ' between wakes are not lost.
        Me.m_Event.Set()
        Return True
    End Function

    Private Sub _Thread(ByVal e As Threading.AutoResetEvent)
        Try
            While Not m_Exit
                ' Each Set releases one worker; the inner loop then keeps dequeuing until the
                ' queue is empty.
                Me.m_Event.WaitOne()

                While True
                    If m_Exit Then Exit While

                    Dim s As NDI.NDISource = Nothing
                    SyncLock Me.m_Queue
                        If Me.m_Queue.Count > 0 Then
                            s = Me.m_Queue.Dequeue
                            ' Marking the source as processing under the same lock as the dequeue
                            ' means Add always finds it in one of the lists.
                            Me.m_Processing.Add(s)
                        End If
                    End SyncLock

                    If s Is Nothing Then
                        Exit While
                    Else
                        Dim nea As New NDIQueueEventArgs
                        nea.Source = s

                        Try
                            ' If a handler throws, Result keeps its default False, so the source
                            ' is delayed like any failure.
                            RaiseEvent ProcessSource(Me, nea)
                        Catch ex As Exception
                            Console.WriteLine("NDIQueueError: " & ex.ToString)
                        End Try

                        SyncLock Me.m_Queue
                            If Not nea.Result Then
                                ' A failure at 10:00:00 blocks re-adding until 10:01:00.
                                nea.NextCheck = Now.AddSeconds(60)
                                Me.m_Delayed.Add(nea)
                            End If

                            If Me.m_Processing.Contains(s) Then
                                Me.m_Processing.Remove(s)
                            End If
                        End SyncLock
                    End If
                End While
            End While

            ' Pass the exit signal on so the next waiting worker also wakes.
            Me.m_Event.Set()
        Catch ex As Exception
            ' Handler exceptions are caught per source; anything reaching here ends this worker
            ' permanently.
            Console.WriteLine("NDIQueueError: " & ex.ToString)
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Workers see the flag only between sources; a running handler finishes first.
                m_Exit = True

                If Not Me.m_Event Is Nothing Then
                    Me.m_Event.Set()
                End If

                If Not Me.m_Queue Is Nothing Then
                    SyncLock Me.m_Queue
                        Me.m_Queue.Clear()
                    End SyncLock
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
