Imports System.Threading

Public Class VCClock

    ''' <summary>
    ''' Times are in 100 ns units, so 1 ms is 10000 units.
    ''' </summary>
    Public Const TICKS_PER_MS As Integer = 10000
    ''' <summary>
    ''' 10,000,000 units, which is one second.
    ''' </summary>
    Const MAX_WAIT_TIME As Integer = TICKS_PER_MS * 1000

    Private m_Clock As Stopwatch
    Private m_StartTime As Long
    Private m_Running As Boolean
    Private m_Lock As VCLock

    Public Sub New()
        m_Clock = Stopwatch.StartNew()
        m_Lock = New VCLock()
    End Sub

    Private m_Rate As Single = 1.0!

    Public Property Rate As Single
        Get
            Return m_Rate
        End Get
        Set
            SyncLock m_Lock
                If (m_Running) Then
                    m_StartTime += GetTimeInternal()
                    m_Clock = Stopwatch.StartNew()
                End If
                m_Rate = Value
            End SyncLock
        End Set
    End Property
    Public Sub Start(startTime As Long)

        SyncLock m_Lock
            ' startTime is the value GetTime reports at the moment of starting; the stopwatch
            ' restarts from zero.
            m_StartTime = startTime
            m_Clock = Stopwatch.StartNew()
            m_Running = True
        End SyncLock
    End Sub


    Public Sub AddTime(ticks As Long)
        ' Shifting is ignored while stopped, because Start replaces the offset anyway.
        If (Not m_Running) Then
            Return
        End If

        SyncLock m_Lock
            m_StartTime += ticks
        End SyncLock

    End Sub

    Public Sub [Stop]()

        SyncLock m_Lock
            m_Clock.Stop()
            m_Running = False
        End SyncLock

    End Sub

    Public ReadOnly Property Running As Boolean
        Get
            Return m_Running
        End Get
    End Property

    Private Function GetTimeInternal() As Long
        'The system clock is in milliseconds : 1000 thousand = 1000000 nanos
        'We need to convert to 100 nanoseconds, so 1 point = 0.1 microseconds
        'That mean 0.1 microseconds = 100 nanoseconds
        'So 1000 thousand nanoseconds / 100  = 10000 = Convert from MS to 100 nanos

        'Always times 10000 to get correct time unit

        'Stopwatch ticks are not the same on every platform.
        'Linux use a 1000000 ticks per second
        'Windows may use 10000000 ticks per second, but you never know.

        GetTimeInternal = CLng(m_Clock.ElapsedMilliseconds * 10000L * m_Rate)
    End Function

    Public Function GetTime() As Long
        SyncLock m_Lock
            If (Me.m_Running) Then
                GetTime = GetTimeInternal() + m_StartTime
                Exit Function
            End If
        End SyncLock

        ' A stopped clock always reports zero.
        GetTime = 0&
    End Function

    ''' <summary>
    ''' Sleeps until about 1 ms before timestamp, waiting at most one second, and returns True only
    ''' if timestamp was still ahead when called.
    ''' </summary>
    Public Function WaitForTime(timestamp As Long) As Boolean

        If (m_Running) Then
            Dim nowTime As Long = timestamp - GetTime()

            'If there is more than 1 second to wait.
            If (nowTime > MAX_WAIT_TIME) Then
                'If there is more than 1 second needed, just use 1 only
                timestamp = GetTime() + MAX_WAIT_TIME
            End If

            If (nowTime > TICKS_PER_MS) Then

                ' Polls in 1 ms sleeps and leaves early if the clock is stopped.
                Do While (timestamp - TICKS_PER_MS) > GetTime() And m_Running
                    Thread.Sleep(1)
                Loop

            End If

            ' The result uses the distance measured before the one-second cap.
            If nowTime > 0 Then
                Return True
            End If
        End If

        Return False
    End Function


End Class
