''' <summary>
''' Unwraps a counter that wraps at m_WrapValue into a continuous Long. A drop of more than half the
''' range counts as a forward wrap, and a rise of more than half counts as a backward one. For
''' example, with 2^32, the input 4294967290 followed by 5 returns 4294967301.
''' </summary>
Public Class WrapAroundHelper
    Private m_Last As Long = -1
    Private m_WrapCount As Integer = 0
    Private m_WrapValue As Long

    Public Function GetNext(ByVal i As Long) As Long
        If (m_Last = -1) Then
            m_Last = i
        End If
        If (i < m_Last - (m_WrapValue >> 1)) Then
            m_WrapCount += 1
        ElseIf (i > m_Last + (m_WrapValue >> 1)) Then
            m_WrapCount -= 1
        End If
        Dim result As Long = m_WrapCount * m_WrapValue + i
        m_Last = i
        Return result
    End Function

    Public Sub New(ByVal wrapValue As Long)
        m_WrapValue = wrapValue
    End Sub
End Class
