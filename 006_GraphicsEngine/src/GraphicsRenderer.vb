' Drives every registered instance from one background thread at the device frame rate. Each pass
' renders all instances, then composes them all, then presents them all. The instance list lock is
' held for the whole pass, so additions and removals wait for the pass to end. Passes in which any
' instance presented count toward FPS, and disposal stops the thread and joins it.
Imports System.Threading

Public Class GraphicsRenderer
    Inherits GraphicsBase


    Private m_Instances As List(Of GraphicsInstance) = New List(Of GraphicsInstance)
    Private m_Thread As Thread
    Private m_ThreadExit As Boolean = False
    Private m_FPS As Integer = 0
    Private m_Interval As Integer

    Public Sub New(ByVal d As GraphicsDevice)
        ' The interval is compared below against elapsed milliseconds times 10000, so it is used
        ' in 100-nanosecond units.
        m_Interval = d.FrameRate.ToInterval()

        ' Starts at construction; DisposeInternal sets m_ThreadExit and joins the thread to stop
        ' it.
        m_Thread = New Thread(AddressOf RenderThread)
        m_Thread.IsBackground = True
        m_Thread.Start()
    End Sub

    Public Sub AddInstance(ByVal i As GraphicsInstance)
        SyncLock m_Instances
            m_Instances.Add(i)
        End SyncLock
    End Sub

    Public Sub RemoveInstance(ByVal i As GraphicsInstance)
        SyncLock m_Instances
            m_Instances.Remove(i)
        End SyncLock
    End Sub

    Public ReadOnly Property FPS() As Integer
        Get
            ' Reading resets the counter, so each read returns the passes that presented since the
            ' previous read.
            Return Interlocked.Exchange(m_FPS, 0)
        End Get
    End Property

    Private Sub RenderThread()
        Try
            Dim n As Long = 0
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Dim f As Boolean = False

            While Not m_ThreadExit
                f = False

                SyncLock m_Instances
                    For Each i As GraphicsInstance In m_Instances
                        i.Render()
                    Next

                    For Each i As GraphicsInstance In m_Instances
                        i.Compose()
                    Next

                    For Each i As GraphicsInstance In m_Instances
                        If i.Present() Then
                            f = True
                        End If
                    Next
                End SyncLock

                If f Then
                    Interlocked.Increment(m_FPS)
                End If

                ' Targets accumulate from the stopwatch start, so after a late pass the next
                ' passes skip sleeping until the schedule is met again.
                n += m_Interval

                While n > (sw.ElapsedMilliseconds * 10000)
                    Thread.Sleep(1)
                End While
            End While
        Catch ex As Exception
            ' Any exception from an instance ends the loop; it is logged and the thread exits.
            GraphicsLogging.WriteError(ex, "GraphicsRenderer.Thread")
        End Try
    End Sub

    Protected Overrides Sub DisposeInternal()
        If m_Thread IsNot Nothing Then
            m_ThreadExit = True
            m_Thread.Join()
            m_Thread = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub
End Class
