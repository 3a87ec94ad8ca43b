' Stand-in for a PTZ camera head: the pan/tilt/zoom/focus state that the simulated cameras move and report.
''' <summary>
''' Pan and Tilt run -1..1 (up is positive tilt), Zoom and Focus 0..1. Speeds are in units per
''' second; continuous moves advance the position each time Update runs.
''' </summary>
Public Class CameraState
    Public Pan As Single
    Public Tilt As Single
    Public Zoom As Single
    Public Focus As Single
    Public PanSpeed As Single
    Public TiltSpeed As Single
    Public ZoomSpeed As Single
    Public FocusSpeed As Single
    Public FocusManual As Boolean
    Public FocusMoved As String = "" ' direction of the last focus drive: far or near
    Public Tally As Integer
    Private m_Last As DateTime = DateTime.UtcNow

    Public Sub Update()
        Dim dt As Single = CSng((DateTime.UtcNow - m_Last).TotalSeconds)
        m_Last = DateTime.UtcNow
        Pan = Clamp(Pan + PanSpeed * dt, -1, 1)
        Tilt = Clamp(Tilt + TiltSpeed * dt, -1, 1)
        Zoom = Clamp(Zoom + ZoomSpeed * dt, 0, 1)
        Focus = Clamp(Focus + FocusSpeed * dt, 0, 1)
    End Sub

    Private Shared Function Clamp(v As Single, min As Single, max As Single) As Single
        Return Math.Max(min, Math.Min(max, v))
    End Function
End Class
