''' <summary>
''' Maps RTP timestamps onto the sender's clock in 100-ns units using sender reports. Update derives
''' an offset between the unwrapped RTP clock and the report time, and GetTimestamp reverses that
''' offset for each packet. WrapAroundHelper extends 32-bit counters so that values keep increasing
''' across rollover. Both methods share m_NTPNowWrap and the offset under m_Lock.
''' </summary>
Public Class RTPToNTP
    Private m_LastReport As WebRTCSREventArgs
    Private m_Frequency As Double = 0
    Private m_Offset As Long = 0
    Private m_ClockRate As Integer = 0
    Private m_RTPWrap As WrapAroundHelper = New WrapAroundHelper(2 ^ 32)
    Private m_NTPNowWrap As WrapAroundHelper = New WrapAroundHelper(2 ^ 32)
    Private m_NTPLastWrap As WrapAroundHelper = New WrapAroundHelper(2 ^ 32)
    Private m_Lock As New Object
    Private m_LastLastReport As WebRTCSREventArgs
    Private m_LastLastLastReport As WebRTCSREventArgs
    Private m_MinDifferenceRTP As Integer = 0

    Private m_Init As Boolean = False

    Public Sub Update(ByVal e As WebRTCSREventArgs)

        SyncLock m_Lock
            If (e.NTPTimestamp > 0 And e.RTPTimestamp > 0) Then
                Dim mt As Long
                Dim q As Long = m_NTPNowWrap.GetNext(e.RTPTimestamp)
                ' This is RTP units per 100-ns tick, e.g. 90000 Hz gives 0.009.
                m_Frequency = (m_ClockRate * 0.0000001)

                ' Offset = RTP - freq * NTP. For example, RTP 18000 with NTP 1,000,000 at 90000 Hz
                ' gives 18000 - 9000 = 9000.
                mt = CLng(q - (m_Frequency * e.NTPTimestamp))

                If (mt <> m_Offset) Then
                    Dim last As Long = mt - m_Offset

                    If (m_Offset = 0) Then
                        last = 0
                    End If

                    ' Small drifts are ignored: the offset moves only when it is first set or when
                    ' the change is at least clockRate/50 units, which is 1800 (20 ms) at 90000
                    ' Hz.
                    If ((last >= m_MinDifferenceRTP Or last <= -m_MinDifferenceRTP) Or (m_Offset = 0)) Then
                        m_Offset = mt
                    End If
                End If
            End If
        End SyncLock

        m_LastReport = e
    End Sub

    Public Function GetTimestamp(ByVal rtp As Long) As Long
        SyncLock m_Lock
            rtp = m_NTPNowWrap.GetNext(rtp)

            Dim freq As Double = m_Frequency
            Dim offset As Long = m_Offset
            If (freq <> 0) Then
                If (Not m_Init) Then
                    m_Init = True
                End If
                ' Rounds (rtp - offset)/freq to the nearest unit; with offset 9000, rtp 27000
                ' gives 2,000,000, which is 100 ms after the report.
                rtp = (CLng((rtp - offset) / freq + 0.5))
            Else
                ' Returns 0 until a usable report has arrived.
                rtp = 0
            End If
        End SyncLock
        Return rtp
    End Function

    Public Sub New(ByVal clockRate As Integer)
        m_ClockRate = clockRate
        m_MinDifferenceRTP = m_ClockRate / 50
    End Sub

End Class

''' <summary>
''' Unwraps a counter that rolls over at m_WrapValue. A backward jump of more than half the range
''' counts as a rollover: with 2^32, a last value of 4,294,967,000 followed by 100 returns
''' 4,294,967,396. A forward jump of more than half is treated as an older value from before the
''' rollover, so it undoes one wrap.
''' </summary>
Public Class WrapAroundHelper
    ''' <summary>
    ''' -1 marks that no value has been seen yet, so the first value is taken as it is.
    ''' </summary>
    Private m_Last As Long = -1
    Private m_WrapCount As Integer = 0
    Private m_WrapValue As Long

    Public Function GetNext(ByVal i As Long) As Long
        If (m_Last = -1) Then
            m_Last = i
        End If
        If (i < (m_Last - (m_WrapValue >> 1))) Then
            m_WrapCount += 1
        ElseIf (i > (m_Last + (m_WrapValue >> 1))) Then
            m_WrapCount -= 1
        End If
        Dim l As Long = (m_WrapCount * m_WrapValue) + i
        m_Last = i
        Return l
    End Function

    Public Sub New(ByVal wrapValue As Long)
        m_WrapValue = wrapValue
    End Sub

End Class
