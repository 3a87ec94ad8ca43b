Imports System.Diagnostics.Stopwatch

Public Class NDIClock

    Public Const INVALID_TIME As Long = -1


    ''' <summary>
    ''' The default of 333333 ticks is 30 fps in 100 ns units. It is used only if fps matches no
    ''' case.
    ''' </summary>
    Private m_VideoInterval As Long = 333333

    Dim m_LastVideo As Long = INVALID_TIME
    Dim m_LastAudio As Long = INVALID_TIME
    Private m_Stopwatch As Stopwatch

    Public Sub New(fps As Single)

        Select Case fps
            Case 60 : m_VideoInterval = 166666
            Case 59.94F : m_VideoInterval = 166833 'Actually 166833.3333
            Case 50 : m_VideoInterval = 200000
            Case 29.97F : m_VideoInterval = 333667 'Actually 333666.6667
            Case 30 : m_VideoInterval = 333333
            Case 25 : m_VideoInterval = 400000
            Case Else
                ' For other rates this rounds to the nearest tick. For example, 24 fps gives
                ' 10000000 / 24 = 416666.67, which becomes 416667.
                m_VideoInterval = CLng(10000000.0F / fps) ' convert to 10 MHz
        End Select

        m_Stopwatch = System.Diagnostics.Stopwatch.StartNew()
    End Sub


    ''' <summary>
    ''' Whole milliseconds scaled to 100 ns ticks, so the clock only advances in steps of 10000
    ''' ticks.
    ''' </summary>
    Private Function Clock() As Long
        'The Ticks resolution in Windows may be coarser and hence may be unreliable.
        'Ticks = 100ns

        Return (m_Stopwatch.ElapsedMilliseconds * TimeSpan.TicksPerMillisecond)
    End Function

    ''' <summary>
    ''' Rounds elapsed time down to a multiple of interval, then steps forward at most maxFrames
    ''' intervals to pass lastTime. Example: interval 333333 and elapsed 700000 give 666666. On
    ''' INVALID_TIME, lastTime stays unchanged.
    ''' </summary>
    Private Function GetNextTimestamp(ByRef lastTime As Long, interval As Long, maxFrames As Integer) As Long

        Dim elapsed As Long = Clock()

        Dim n As Long = elapsed \ interval
        Dim t2 As Long = n * interval

        'Skipping frames: Slower fps but relative to physical time value
        If (t2 <= lastTime) Then

            For i = 1 To maxFrames
                t2 += interval
                If t2 > lastTime Then Exit For
            Next

            If (t2 <= lastTime) Then Return INVALID_TIME 'Could not find a new timestamp value
        End If

        lastTime = t2
        Return t2
    End Function


    Public Function GetVideoTimestamp() As Long

        Return GetNextTimestamp(m_LastVideo, m_VideoInterval, 2)
    End Function

    Public Function GetAudioTimestamp(sampleRate As Integer, samples As Integer) As Long

        'In order to keep the sub-tick part from rounding off, a conversion to
        '100NS ticks must be done on the entire numerator before it is divided by the sample rate.
        Dim interval As Long = samples

        ' "/" divides as Double, and the result rounds to Long. For example, 1600 samples at 48000
        ' Hz give 333333.33, stored as 333333.
        interval = (interval * TimeSpan.TicksPerSecond) / sampleRate
        Return GetNextTimestamp(m_LastAudio, interval, 6)
    End Function
End Class
