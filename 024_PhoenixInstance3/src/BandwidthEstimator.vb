' Turns a stream of loss and bandwidth reports into a current bandwidth target held between a
' floor and a ceiling. Report is the only input. Clean reports feed a three-slot rolling average,
' and every third consecutive one lifts the target to 1.3 times the best average seen. Lossy
' reports first cut the target to 70 percent of that best value, then drop it to the floor through
' LossReset if loss persists or is severe. A positive FixedBandwidth overrides the computed target
' without changing it.
Imports VALMEBEX.IceLink

Public Class BandwidthEstimator
    Public Const MIN_BANDWIDTH As Integer = 300
    Public Const MAX_BANDWIDTH As Integer = 2000
    Public Const DEFAULT_BANDWIDTH As Integer = 800
    Private Const MAX_THRESHOLD As Single = 0.7F
    Private Const ADD_SECONDS As Integer = 3
    Private Const RESET_SECONDS As Integer = 5
    Private Const ESTIMATE_LOSS As Single = 0.03F
    Private Const RESET_LOSS As Single = 0.5F

    Private m_MaxBandwidth As Integer = MAX_BANDWIDTH
    Private m_CurBandwidth As Integer = DEFAULT_BANDWIDTH
    Private m_Estimated As Boolean = False
    ''' <summary>
    ''' Starts at the floor, so no estimate can be made until a clean average above the floor has
    ''' been recorded.
    ''' </summary>
    Private m_MaxReportedBandwidth As Long = MIN_BANDWIDTH
    Private m_EstimatedBandwidth As Long = MIN_BANDWIDTH
    Private m_NoLossCount As Integer = 0
    Private m_LossCount As Integer = 0
    Private m_FixedBandwidth As Integer = 0

    Private m_BandwidthAverage(2) As Long
    Private m_BandwidthAverageIndex As Integer

    Public ReadOnly Property CurrentBandwidth() As Integer
        Get
            If m_FixedBandwidth > 0 Then Return m_FixedBandwidth
            Return m_CurBandwidth
        End Get
    End Property
    Public Property FixedBandwidth() As Integer
        Get
            Return m_FixedBandwidth
        End Get
        Set(value As Integer)
            m_FixedBandwidth = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the sample in the ring and averages only the positive slots, so samples 900 then 1200
    ''' give 1050. The division is floating point, so CLng rounds, with halves going to the even
    ''' number.
    ''' </summary>
    Private Function GetAverageBandwidth(bandwidth As Long) As Long
        m_BandwidthAverage(m_BandwidthAverageIndex) = bandwidth
        m_BandwidthAverageIndex += 1
        If m_BandwidthAverageIndex = m_BandwidthAverage.Length Then m_BandwidthAverageIndex = 0
        Dim total As Long = 0
        Dim validCount As Integer = 0
        For Each val As Long In m_BandwidthAverage
            If val > 0 Then
                total += val
                validCount += 1
            End If
        Next
        If validCount > 0 Then total = CLng(total / validCount)
        Return total
    End Function

    Public Sub Reset()
        m_CurBandwidth = DEFAULT_BANDWIDTH
        m_MaxBandwidth = MAX_BANDWIDTH
        m_Estimated = False
        m_NoLossCount = 0
        m_LossCount = 0
        m_EstimatedBandwidth = MIN_BANDWIDTH
        m_MaxReportedBandwidth = MIN_BANDWIDTH
    End Sub

    Private Sub LossReset()
        m_CurBandwidth = MIN_BANDWIDTH
        If m_Estimated Then
            ' Only the first reset after an estimate lowers the ceiling, and the lowered ceiling
            ' stays until Reset.
            If m_MaxBandwidth = MAX_BANDWIDTH Then
                m_MaxBandwidth = CInt(m_EstimatedBandwidth)
            End If
            m_Estimated = False
        End If
        m_NoLossCount = 0
        m_LossCount = 0
        m_MaxReportedBandwidth = MIN_BANDWIDTH
    End Sub

    Public Sub Report(loss As Single, bandwidth As Long)
        If loss > ESTIMATE_LOSS Then
            m_NoLossCount = 0
            m_LossCount += 1
            ' This is the first loss after clean growth. A best average of 1000 makes the target
            ' 700, and the loss counter restarts, so five more lossy reports are needed before a
            ' reset.
            If Not m_Estimated And m_MaxReportedBandwidth > MIN_BANDWIDTH Then
                Dim estimatedBandwidth As Integer = CInt(m_MaxReportedBandwidth * MAX_THRESHOLD)
                SetBandwidth(estimatedBandwidth)
                m_Estimated = True
                m_EstimatedBandwidth = estimatedBandwidth
                m_LossCount = 0
            ElseIf (loss > RESET_LOSS And Not m_Estimated) Or m_LossCount >= RESET_SECONDS Then
                LossReset()
            End If
        ElseIf loss = 0 And bandwidth > 0 Then
            bandwidth = GetAverageBandwidth(bandwidth)
            m_NoLossCount += 1
            m_LossCount = 0
            If m_NoLossCount >= ADD_SECONDS Then
                m_NoLossCount = 0
                If bandwidth > m_MaxReportedBandwidth Then
                    m_MaxReportedBandwidth = bandwidth
                End If
                ' A best average of 1000 gives 1300, but once an estimate of 700 exists, growth
                ' stops at 700 until LossReset clears the estimate.
                Dim estimatedBandwidth As Integer = CInt(m_MaxReportedBandwidth * 1.3)
                If estimatedBandwidth > m_EstimatedBandwidth And m_Estimated Then
                    estimatedBandwidth = CInt(m_EstimatedBandwidth)
                End If
                SetBandwidth(estimatedBandwidth)
            End If
        End If
    End Sub

    Private Sub SetBandwidth(value As Integer)
        If value < MIN_BANDWIDTH Then value = MIN_BANDWIDTH
        ' The ceiling is applied after the floor. If LossReset set a ceiling below the floor (a
        ' best average of 301 gives an estimate of 211), the ceiling wins.
        If value > m_MaxBandwidth Then value = m_MaxBandwidth
        m_CurBandwidth = value
    End Sub
End Class
