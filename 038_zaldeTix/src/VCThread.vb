' Runs a caller-supplied procedure repeatedly on a background thread until asked to stop, with an
' auto-reset event that the procedure can wait on and other threads can signal. StartThread
' creates that event, so it must be called once before WaitForData or SetDataReady. StopThread
' sets the exit flag and signals the event so a waiting procedure wakes, then joins for up to five
' seconds before aborting. Exceptions from the init or process procedure end the loop and are
' raised as the ThreadException event.
Imports System.Threading

Public Class VCThread
    Inherits VCBase
    Implements IVCWaitToken


    Private m_Thread As Thread
    Private m_ThreadExit As Boolean
    Private m_DataReady As AutoResetEvent
    Private m_ProcessFunc As ThreadStart
    Private m_InitFunc As ThreadStart

    Public Sub New()

    End Sub

    Public Sub StartThread(ByVal proc As ThreadStart, Optional ByVal init As ThreadStart = Nothing)
        If m_Thread IsNot Nothing Then
            Throw New VCException("Thread already started")
        End If

        m_InitFunc = init
        m_ProcessFunc = proc
        m_ThreadExit = False

        m_DataReady = New AutoResetEvent(False)

        m_Thread = New Thread(AddressOf ThreadProc)
        m_Thread.IsBackground = True
        m_Thread.Start()

    End Sub
    Public Sub BeginThreadExit()
        m_ThreadExit = True
    End Sub
    Public Sub StopThread()
        If m_Thread IsNot Nothing Then
            BeginThreadExit()
            SetDataReady()
            If m_Thread.Join(5000) = False Then
                VCLogging.WriteWarning("VCThread.Aborting")
                m_Thread.Abort()


            End If
            m_Thread = Nothing
        End If
        If m_DataReady IsNot Nothing Then
            m_DataReady.Close()
            m_DataReady = Nothing

        End If

    End Sub

    Public Function IsThreadExited() As Boolean
        Return m_ThreadExit
    End Function
    Public Sub WaitForData()
        m_DataReady.WaitOne()

    End Sub
    Public Sub SetDataReady()
        m_DataReady.Set()
    End Sub


    Protected Sub ThreadProc()
        Try
            If m_InitFunc IsNot Nothing Then
                m_InitFunc()
            End If

            Do While m_ThreadExit = False
                m_ProcessFunc()
            Loop
        Catch ex As Exception
            OnThreadException(ex, "Thread")
        End Try
        ' Setting the flag after the loop, including after an exception, makes IsThreadExited and
        ' IsCancelled report true once the thread has finished.
        m_ThreadExit = True
    End Sub
    Protected Overrides Sub DisposeInternal()
        StopThread()
        MyBase.DisposeInternal()
    End Sub
    Public Function IsCancelled() As Boolean Implements IVCWaitToken.IsCancelled
        Return m_ThreadExit
    End Function


End Class
