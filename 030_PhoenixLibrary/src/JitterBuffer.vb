' Frames are buffered and paced for playback. Write stamps each frame with the shared
' JitterClock's time and queues it, signalling an AutoResetEvent. A background thread calls Read
' in a loop and raises FrameReady for each frame it gets. After the first STARTUP_COUNT frames,
' Read holds a frame until its play time from the clock is within 20000 clock units. Frames older
' than the clock's MaximumBuffer are released at once.
Imports System.Threading

Public Class JitterBuffer
    Inherits WebRTCBase

    Private m_Queue As New Queue(Of WebRTCData)
    Private m_LastLatency As Long
    Private m_Clock As JitterClock
    Private m_Thread As Thread
    Private m_ThreadExit As Boolean = False
    Private m_Name As String = ""
    Private m_Ready As New AutoResetEvent(False)

    Public Event FrameReady(ByVal sender As Object, ByVal e As JitterBufferEventArgs)
    Private Const STARTUP_COUNT As Integer = 50
    Private m_Count As Integer = 0

    Private Declare Function timeEndPeriod Lib "winmm.dll" (ByVal uPeriod As UInteger) As UInteger

    ''' <summary>
    ''' Order matters here. The exit flag is set and the event signalled before Join, so a Read
    ''' blocked in WaitOne wakes and the loop ends within the one-second join.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_Queue IsNot Nothing Then
            SyncLock m_Queue
                m_Queue.Clear()
            End SyncLock
        End If

        If m_Thread IsNot Nothing Then
            m_ThreadExit = True
            m_Ready.Set()
            m_Thread.Join(1000)
            m_Thread = Nothing
        End If
        If m_Ready IsNot Nothing Then
            m_Ready.Close()
            m_Ready = Nothing
        End If
        timeEndPeriod(1)

        MyBase.DisposeInternal()
    End Sub

    Public Sub New(ByVal clock As JitterClock, ByVal name As String)
        ' Sets a 1 ms Windows timer resolution, which the 2 ms sleeps in Read rely on. It is
        ' undone by the timeEndPeriod(1) call in DisposeInternal.
        Winmm.timeBeginPeriod(1)
        m_Clock = clock
        m_Name = name

        m_Thread = New Thread(AddressOf _Thread)
        m_Thread.IsBackground = True
        m_Thread.Start()
    End Sub

    Protected Sub OnFrameReady(ByVal e As JitterBufferEventArgs)
        RaiseEvent FrameReady(Me, e)
    End Sub

    ''' <summary>
    ''' FrameReady handlers run on this background thread. Any exception from Read or a handler
    ''' pauses the loop for 500 ms instead of ending it.
    ''' </summary>
    Private Sub _Thread()
        While m_ThreadExit = False
            Try
                Dim f As WebRTCData = Read()
                If f IsNot Nothing Then
                    Dim e As New JitterBufferEventArgs(f)
                    OnFrameReady(e)
                End If
            Catch ex As Exception
                Thread.Sleep(500)
            End Try
        End While
    End Sub

    Public Sub Write(ByVal frame As WebRTCData)
        ' Records the arrival time, so latency is measured from when the frame was queued.
        frame.Clock = m_Clock.GetClock
        SyncLock m_Queue
            m_Queue.Enqueue(frame)
        End SyncLock
        m_Ready.Set()
    End Sub

    Public ReadOnly Property Latency As Long
        Get
            Return m_LastLatency
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Private Function Read() As WebRTCData
        Dim f As WebRTCData = Nothing, clock As Long

        ' Waits at most 200 ms, so the loop rechecks m_ThreadExit even when no frames arrive.
        If m_Queue.Count = 0 Then m_Ready.WaitOne(200)

        SyncLock m_Queue
            If m_Queue.Count = 0 Then Return Nothing
            f = m_Queue.Dequeue
        End SyncLock

        ' The first 50 frames skip pacing and leave Latency unchanged.
        If m_Count < STARTUP_COUNT Then
            m_Count += 1
            Return f
        End If

        clock = m_Clock.GetClock
        Dim played As Long = m_Clock.GetTimestamp(Me, f.Timestamp, f.Clock)
        Dim latency As Long = clock - f.Clock

        If latency <= m_Clock.MaximumBuffer Then
            ' I'm not too far behind, play the frame
            Do While played > clock + 20000 And m_ThreadExit = False
                ' Even if my buffer is not full, try to keep even timing
                Thread.Sleep(2)
                clock = m_Clock.GetClock
            Loop

        Else
            ' I'm behind, play immediately
            m_LastLatency = latency
            Return f
        End If

        m_LastLatency = clock - f.Clock
        Return f
    End Function

End Class

Public Class JitterBufferEventArgs
    Inherits System.EventArgs

    Public Data As WebRTCData

    Public Sub New(ByVal f As WebRTCData)
        Data = f
    End Sub
End Class
