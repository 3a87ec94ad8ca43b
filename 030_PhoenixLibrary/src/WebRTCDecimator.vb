''' <summary>
''' Tracks how far the gaps between timestamps drift from a fixed interval and returns whole
''' intervals gained (positive) or lost (negative). Example with interval 100: timestamps 100 then
''' 350 give elapsed 250, which adds 150 to the accumulator, so the call returns 1 and keeps 50. The
''' first call, non-positive timestamps and backward steps return 0, yet each call still becomes the
''' new reference time.
''' </summary>
Public Class WebRTCDecimator
    Private m_Interval As Integer
    Private m_LastTime As Long = -1
    Private m_Accumulated As Long = 0

    Public Sub New(ByVal outputInterval As Integer)
        m_Interval = outputInterval
    End Sub
    Public Function Decimate(ByVal timestamp As Long) As Integer
        Dim ret As Integer = 0
        Dim elapsed As Long

        If timestamp > 0 And m_LastTime > 0 Then
            elapsed = timestamp - m_LastTime

            If elapsed < 0 Then
                Return 0
            End If

            If elapsed >= m_Interval Then
                m_Accumulated = m_Accumulated + (elapsed - m_Interval)

                While m_Accumulated >= m_Interval
                    m_Accumulated = m_Accumulated - m_Interval
                    ret += 1
                End While

            ElseIf elapsed < m_Interval Then
                m_Accumulated = m_Accumulated - (m_Interval - elapsed)

                While m_Accumulated <= -m_Interval
                    m_Accumulated = m_Accumulated + m_Interval
                    ret -= 1
                End While
            End If

        End If

        m_LastTime = timestamp

        Return ret
    End Function

End Class
