' Runs queued entries one at a time on a dedicated background thread and raises Process for each
' one on that thread. Enqueue adds an entry under the queue lock and signals an auto-reset event.
' The worker then wakes, drains everything queued and waits again, so several signals sent before
' it wakes are served by one pass. Dispose sets the exit flag and signals, so a waiting worker
' wakes and leaves.
Imports System.Threading
Imports System.Collections.Generic

Friend Class ProcessThreadEventArgs(Of TEntry)
    Inherits System.EventArgs

    Public Entry As TEntry
End Class

Friend Class ProcessThread(Of TEntry)
    Implements IDisposable

    Private m_Thread As Thread
    Private m_ThreadExit As Boolean
    Private m_ThreadSignal As AutoResetEvent
    Private m_Queue As New Queue(Of TEntry)

    Event Process(sender As Object, e As ProcessThreadEventArgs(Of TEntry))

    Public Sub New()
        m_ThreadSignal = New AutoResetEvent(False)
        m_ThreadExit = False

        m_Thread = New Thread(New ThreadStart(AddressOf _Thread))
        m_Thread.IsBackground = True
        m_Thread.Start()
    End Sub

    Public Sub Enqueue(f As TEntry)
        SyncLock (m_Queue)
            m_Queue.Enqueue(f)
        End SyncLock

        m_ThreadSignal.[Set]()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Queue.Count
        End Get
    End Property

    Private Sub _Thread()
        ' Any exception, including one thrown by a Process handler, ends the loop and the thread,
        ' and later entries are then never processed.
        Try


            While (Not m_ThreadExit)
                m_ThreadSignal.WaitOne()

                While (m_Queue.Count > 0)
                    If (m_ThreadExit) Then
                        Return
                    End If

                    Dim f As TEntry = Nothing
                    SyncLock (m_Queue)
                        If (m_Queue.Count > 0) Then
                            f = m_Queue.Dequeue()
                        End If
                    End SyncLock

                    ' Entries equal to Nothing are dequeued but never raised.
                    If (f IsNot Nothing) Then
                        Dim args As New ProcessThreadEventArgs(Of TEntry)
                        args.Entry = f

                        RaiseEvent Process(Me, args)
                    End If
                End While

            End While
        Catch ex As Exception

        End Try
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If (m_Thread IsNot Nothing) Then
                m_ThreadExit = True
                m_ThreadSignal.Set()
                ' Join waits at most one second, and the event is closed afterwards even if the
                ' thread has not yet finished.
                m_Thread.Join(1000)
                m_Thread = Nothing
                m_ThreadSignal.Close()
                m_ThreadSignal = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

#End Region

End Class
