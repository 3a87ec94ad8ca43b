Imports System.Threading

''' <summary>
''' Runs queued callbacks one at a time, in order, on a single background MTA thread.
''' </summary>
Public Class GraphicsDispatcher
    Inherits GraphicsBase

    Private Class GraphicsDispatch

        Private m_Callback As WaitCallback
        Private m_Complete As AutoResetEvent
        Private m_Exception As System.Exception

        Public Sub New(ByVal c As WaitCallback, ByVal async As Boolean)
            MyBase.New()
            m_Callback = c

            ' If not async, than setup complete trigger
            If Not async Then
                m_Complete = New AutoResetEvent(False)
            End If

        End Sub

        '''
        ''' Calls the method associated with the Dispatch
        '''
        Public Sub Invoke()

            Try

                m_Callback.Invoke(Nothing)

            Catch ex As System.Exception

                ' Store the exception and pass it through
                m_Exception = ex
                GraphicsLogging.WriteError(ex, "Dispatch.Invoke")

            Finally

                ' Signal completion
                If Not m_Complete Is Nothing Then
                    m_Complete.Set()
                End If

            End Try

        End Sub

        ''' <summary>
        ''' Returns after 15000 ms even if the callback is still running. An exception from the
        ''' callback is rethrown on the waiting thread.
        ''' </summary>
        Public Sub Wait()
            ' For completion
            m_Complete.WaitOne(15000)

            ' Pass the exception 
            If Not m_Exception Is Nothing Then Throw m_Exception
        End Sub

    End Class

    ''' <summary>
    ''' Created when the type is first used, and its thread starts at once.
    ''' </summary>
    Private Shared m_Dispatcher As GraphicsDispatcher = New GraphicsDispatcher
    Private m_Thread As Thread = Nothing
    Private m_ThreadExit As Boolean = False
    Private m_Queue As Queue(Of GraphicsDispatch) = New Queue(Of GraphicsDispatch)
    Private m_QueueReady As AutoResetEvent = New AutoResetEvent(False)

    Public Shared ReadOnly Property Current() As GraphicsDispatcher
        Get
            Return m_Dispatcher
        End Get
    End Property

    ''' <summary>
    ''' Reports the calling thread's apartment, never the dispatcher thread's, which is always MTA.
    ''' </summary>
    Public Shared Function IsThreadSTA() As Boolean
        Return (Thread.CurrentThread.GetApartmentState = ApartmentState.STA)
    End Function

    Public Sub New()

        ' Create the thread required to dispatch
        m_Thread = New Thread(AddressOf ThreadLoop)
        m_Thread.IsBackground = True
        m_Thread.SetApartmentState(ApartmentState.MTA)
        m_Thread.Start()

    End Sub

    ''' <summary>
    ''' Blocks until done. Called from the dispatcher thread itself, it waits the full 15 s because
    ''' the queue cannot drain meanwhile.
    ''' </summary>
    Public Sub Invoke(ByVal w As WaitCallback)
        Dim dispatch As GraphicsDispatch

        ' Build a dispatch
        dispatch = New GraphicsDispatch(w, False)

        ' Add to the queue
        SyncLock m_Queue
            m_Queue.Enqueue(dispatch)
        End SyncLock
        ' Several Sets can merge into one wake-up, which is why the loop below drains the whole
        ' queue each time.
        m_QueueReady.Set()

        ' Wait on the dispatch
        dispatch.Wait()
    End Sub

    ''' <summary>
    ''' No completion event, so the caller is not told when it finishes. Exceptions are only logged.
    ''' </summary>
    Public Sub BeginInvoke(ByVal w As WaitCallback)
        Dim dispatch As GraphicsDispatch

        ' Build a dispatch
        dispatch = New GraphicsDispatch(w, True)

        ' Add to the queue
        SyncLock m_Queue
            m_Queue.Enqueue(dispatch)
        End SyncLock
        m_QueueReady.Set()
    End Sub

    Private Sub ThreadLoop()

        GraphicsLogging.WriteInfo("Begin", "Dispatcher")

        ' Process until the thread is killed
        While Not m_ThreadExit

            ' Wait
            m_QueueReady.WaitOne()

            ' Process actions until exit
            While Not m_ThreadExit
                Dim dispatch As GraphicsDispatch = Nothing

                ' Get the next dispatch
                SyncLock m_Queue
                    If m_Queue.Count > 0 Then
                        ' More left
                        dispatch = m_Queue.Dequeue
                    End If
                End SyncLock

                ' Check for completion
                If dispatch Is Nothing Then Exit While

                ' Invoke the dispatch
                dispatch.Invoke()

            End While

        End While

        GraphicsLogging.WriteInfo("End", "Dispatcher")
    End Sub

    ''' <summary>
    ''' The thread ends after its current callback. Items still queued never run, and Invoke callers
    ''' waiting on them return after their timeout.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        m_ThreadExit = True

        ' Release event - will allow an exit
        If Not m_QueueReady Is Nothing Then
            m_QueueReady.Set()
        End If

        ' Wait for the thread to die
        If Not m_Thread Is Nothing Then
            m_Thread.Join()
            m_Thread = Nothing
        End If

        ' Finally - Release the queue
        If Not m_QueueReady Is Nothing Then
            m_QueueReady.Close()
            m_QueueReady = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub
End Class
