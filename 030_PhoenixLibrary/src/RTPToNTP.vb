''' <summary>
''' Converts RTP timestamps to the sender's NTP-based time using sender reports. The factor
''' clockRate/10^7 implies NTPTimestamp units of 1/10,000,000 second. Update unwraps the report's
''' RTP value and stores offset = rtp − factor × NTPTimestamp. GetTimestamp inverts this as (rtp −
''' offset) / factor, rounded, then subtracts the start value, and returns 0 before any usable
''' report. Both methods feed the same wrap helper, so their values share one wrap count.
''' </summary>
Public Class RTPToNTP
    Dim m_LastReport As WebRTCSREventArgs
    Dim m_Frequency As Double = 0
    Dim m_Offset As Long = 0
    Dim m_ClockRate As Integer = 0
    Dim m_StartNTP As Long = 0
    Dim m_RTPWrap As New WrapAroundHelper(2 ^ 32)
    Dim m_NTPNowWrap As New WrapAroundHelper(2 ^ 32)
    Dim m_NTPLastWrap As New WrapAroundHelper(2 ^ 32)
    Dim m_Lock As New Object()

    Dim m_LastLastReport As WebRTCSREventArgs
    Dim m_LastLastLastReport As WebRTCSREventArgs
    Dim m_MinDifferenceRTP As Integer = 0
    Dim m_Init As Boolean = False
    Public Sub Update(ByVal e As WebRTCSREventArgs)

        SyncLock m_Lock
            If (e.NTPTimestamp > 0 And e.RTPTimestamp > 0) Then


                Dim t As Long = m_NTPNowWrap.GetNext(e.RTPTimestamp)

                m_Frequency = m_ClockRate * 0.0000001

                Dim newOffset As Long = t - m_Frequency * e.NTPTimestamp

                If (newOffset <> m_Offset) Then
                    Dim difference As Long = newOffset - m_Offset
                    If (m_Offset = 0) Then
                        difference = 0
                    End If
                    ' Offset moves smaller than clockRate/50 (20 ms of RTP, which is 1800 at 90
                    ' kHz) are ignored as jitter, while the first report's offset is always taken.
                    If (difference >= m_MinDifferenceRTP Or difference <= -m_MinDifferenceRTP Or m_Offset = 0) Then
                        m_Offset = newOffset
                    End If
                End If
            End If
        End SyncLock
        m_LastReport = e
    End Sub

    Public Function GetTimestamp(ByVal rtp As Long) As Long
        Dim freq As Double
        Dim offset As Long
        SyncLock m_Lock
            rtp = m_NTPNowWrap.GetNext(rtp)
            freq = m_Frequency
            offset = m_Offset

            If (freq <> 0) Then
                If (m_Init = False) Then m_Init = True
                ' For example, at 90 kHz the factor is 0.009, so an rtp 900 above the offset gives
                ' 100,000 units, which is 10 ms.
                rtp = (rtp - offset) / (freq) + 0.5
                rtp -= m_StartNTP
            Else
                rtp = 0
            End If
        End SyncLock
        Return rtp
    End Function

    Public Sub New(ByVal clockRate As Integer, startNtp As Long)
        m_ClockRate = clockRate
        m_StartNTP = startNtp
        m_MinDifferenceRTP = m_ClockRate / 50
    End Sub
End Class
