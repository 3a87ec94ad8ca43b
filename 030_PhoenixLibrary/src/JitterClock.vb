''' <summary>
''' Maps sender timestamps onto a local playout clock counted in 100-nanosecond ticks from a
''' Stopwatch, with each frame held about MINIMUM_BUFFER (50 ms) after its arrival. The first call
''' fixes an offset between arrival time and timestamp, and later calls reuse it. The offset is
''' rebuilt from the current frame when that frame would already be late, or when its wait exceeds
''' the maximum buffer (600 ms, or 150 ms in low-latency mode). One lock serialises callers, since
''' they share the offset.
''' </summary>
Public Class JitterClock
    Private m_ClockOffset As Long = -1
    Private m_Sync As Object = New Object()

    Public Const MINIMUM_BUFFER As Long = 5 * 100000L
    Public Const MAXIMUM_BUFFER As Long = 6000000L
    Public Const MAXIMUM_BUFFER_LL As Long = 1500000L
    Public Const ADJUST_INTERVAL As Long = 100000L
    Private Const TICKS_PER_MS As Integer = 10000

    Private m_Clock As Stopwatch
    Private m_MaximumBuffer As Long
    Public Sub New(ByVal lowLatency As Boolean)
        m_Clock = Stopwatch.StartNew()

        m_MaximumBuffer = MAXIMUM_BUFFER
        If lowLatency Then
            m_MaximumBuffer = MAXIMUM_BUFFER_LL
        Else
            m_MaximumBuffer = MAXIMUM_BUFFER
        End If
    End Sub

    Public ReadOnly Property MaximumBuffer() As Long
        Get
            Return m_MaximumBuffer
        End Get
    End Property

    Public Function GetClock() As Long
        Return m_Clock.ElapsedMilliseconds * TICKS_PER_MS
    End Function

    Private Sub ResetClock(ByVal clock As Long, ByVal timestamp As Long)
        ' Playout is timestamp plus offset, so this schedules the current frame MINIMUM_BUFFER
        ' after arrival; for example, arrival 1,000,000 and timestamp 200 give offset 1,299,800
        ' and playout 1,500,000.
        m_ClockOffset = clock + MINIMUM_BUFFER - timestamp

    End Sub

    Public Function GetTimestamp(ByVal b As JitterBuffer, ByVal timestamp As Long, ByVal arrivalTime As Long) As Long
        SyncLock m_Sync
            Dim t As Long = GetClock()

            ' An offset of -1 means no frame has anchored the clock yet.
            If (m_ClockOffset = -1) Then
                ResetClock(arrivalTime, timestamp)
            End If

            Dim delta As Long = t - arrivalTime
            Dim q As Long = timestamp + m_ClockOffset
            Dim delta2 As Long = q - t

            ' If the scheduled time is already past but the frame arrived less than 50 ms ago, the
            ' clock is re-anchored so the returned time is not in the past.
            If (delta2 < 0 AndAlso delta < MINIMUM_BUFFER) Then
                ResetClock(arrivalTime, timestamp)
                q = timestamp + m_ClockOffset
                delta2 = q - t
            End If
            ' A frame that has waited too long since arrival, or is scheduled too far ahead,
            ' rebuilds the offset from this frame alone.
            If (delta > m_MaximumBuffer Or delta2 > m_MaximumBuffer) Then
                ResetClock(arrivalTime, timestamp)
                q = timestamp + m_ClockOffset
            End If

            Return q

        End SyncLock
    End Function

End Class
