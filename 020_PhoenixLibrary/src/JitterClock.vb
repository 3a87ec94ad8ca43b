' Turns media timestamps into local render times on a clock counted in 100-ns ticks (milliseconds
' times TICKS_PER_MS). GetTimestamp anchors an offset so that a packet plays MINIMUM_BUFFER after
' it arrived, and it re-anchors when playback would be late or the buffered time grows past the
' maximum. Tick pulls the offset earlier when two JitterBuffers keep reporting high latency. The
' offset is the state both paths change, and m_Sync guards those changes.
Imports System.Diagnostics

Public Class JitterClock

    ''' <summary>
    ''' In clock ticks, 500000 is 50 ms, 6000000 is 600 ms and 1500000 is 150 ms.
    ''' </summary>
    Public Const MINIMUM_BUFFER As Long = 500000
    Public Const MAXIMUM_BUFFER As Long = 6000000
    Public Const MAXIMUM_BUFFER_LL As Long = 1500000
    Public Const ADJUST_INTERVAL As Long = 100000
    Private Const TICKS_PER_MS As Integer = 10000
    ''' <summary>
    ''' -1 means no anchor has been set yet, so the first GetTimestamp sets one.
    ''' </summary>
    Private m_ClockOffset As Long = -1
    Private m_Sync As New Object
    Private m_Clock As Stopwatch = Stopwatch.StartNew()
    Private m_MaximumBuffer As Long = MAXIMUM_BUFFER
    ''' <summary>
    ''' Holds five latency samples, and Tick acts once per full round of them.
    ''' </summary>
    Private m_BufferExcess(4) As Long
    Private m_BufferExcessIndex As Integer = 0
    ''' <summary>
    ''' In clock ticks these are 200 ms and 100 ms.
    ''' </summary>
    Private Const MIN_EXCESS_LATENCY As Long = 2000000
    Private Const EXCESS_LATENCY_SUBTRACT As Long = 1000000

    Public Sub New(ByVal lowLatency As Boolean)
        If (lowLatency) Then
            m_MaximumBuffer = MAXIMUM_BUFFER_LL
        Else
            m_MaximumBuffer = MAXIMUM_BUFFER
        End If
    End Sub

    Public ReadOnly Property MaximumBuffer As Long
        Get
            Return m_MaximumBuffer
        End Get
    End Property

    Public Function GetClock() As Long
        Return m_Clock.ElapsedMilliseconds * TICKS_PER_MS
    End Function

    ''' <summary>
    ''' Picks the offset so that timestamp + offset = clock + MINIMUM_BUFFER. For example, arrival
    ''' 1,000,000 and timestamp 300,000 give offset 1,200,000 and render time 1,500,000, which is 50
    ''' ms after arrival.
    ''' </summary>
    Private Sub ResetClock(ByVal clock As Long, ByVal timestamp As Long)
        m_ClockOffset = clock + MINIMUM_BUFFER - timestamp
    End Sub


    ''' <summary>
    ''' timestamp and arrivalTime must use the same tick units as GetClock. The result is timestamp
    ''' + offset, the render time.
    ''' </summary>
    Public Function GetTimestamp(ByVal b As JitterBuffer, ByVal timestamp As Long, ByVal arrivalTime As Long) As Long
        SyncLock m_Sync
            Dim clock As Long = GetClock()
            If (m_ClockOffset = -1) Then
                ResetClock(arrivalTime, timestamp)
            End If

            Dim latency As Long = clock - arrivalTime
            Dim renderTimestamp As Long = timestamp + m_ClockOffset
            Dim bufferTime As Long = renderTimestamp - clock

            ' The render time has already passed even though the packet arrived recently, which
            ' means the source timeline has shifted, so the offset is re-anchored to this packet.
            If ((bufferTime < 0 AndAlso latency < MINIMUM_BUFFER)) Then
                ResetClock(arrivalTime, timestamp)
                renderTimestamp = timestamp + m_ClockOffset
                bufferTime = renderTimestamp - clock
            End If

            ' Either the packet arrived too late or too much time is buffered; re-anchoring puts
            ' playback back at MINIMUM_BUFFER after arrival.
            If ((latency > m_MaximumBuffer Or (bufferTime > m_MaximumBuffer))) Then
                ResetClock(arrivalTime, timestamp)
                renderTimestamp = timestamp + m_ClockOffset
            End If

            Return renderTimestamp
        End SyncLock
    End Function


    ''' <summary>
    ''' A sample is recorded only when both buffers exist and both latencies are positive; other
    ''' calls do not advance the round.
    ''' </summary>
    Public Sub Tick(ByVal v As JitterBuffer, ByVal a As JitterBuffer)
        If v IsNot Nothing AndAlso a IsNot Nothing Then

            Dim vl As Long = v.Latency
            Dim al As Long = a.Latency

            If ((vl > 0 And al > 0)) Then
                Dim e As Long = Math.Min(vl, al)
                m_BufferExcess(m_BufferExcessIndex) = e
                m_BufferExcessIndex += 1
                If (m_BufferExcessIndex = m_BufferExcess.Length) Then
                    m_BufferExcessIndex = 0
                    ' If even the smallest of the five samples is at least MIN_EXCESS_LATENCY,
                    ' latency stayed high for the whole round. For example, the minimum of 2.5M,
                    ' 2.1M, 3M, 2.2M and 2.4M is 2.1M, so later render times move 100 ms earlier.
                    Dim mex As Long = m_BufferExcess(0)
                    For Each ex In m_BufferExcess
                        If (ex < mex) Then
                            mex = ex
                        End If
                    Next

                    If (mex > 0 AndAlso mex >= MIN_EXCESS_LATENCY) Then
                        SyncLock m_Sync
                            m_ClockOffset -= EXCESS_LATENCY_SUBTRACT
                        End SyncLock
                    End If
                End If
            End If
        End If
    End Sub
End Class
