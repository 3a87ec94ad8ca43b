Partial Public Class GDICursor

    Private Const CURSOR_SHOWING As Int32 = 1
    Private Const SM_CXCURSOR As Int32 = 13
    Private Const SM_CYCURSOR As Int32 = 14

    ''' <summary>
    ''' Returns Nothing when the cursor is hidden or lies outside rgn (desktop coordinates).
    ''' Location is the cursor's top-left inside rgn, clipped to it; CursorOffset is the part cut
    ''' off at the left and top (zero or negative); DrawSize is the visible part.
    ''' </summary>
    Public Function BeginDraw(rgn As Rectangle) As GDICursorState
        Dim s As New GDICursorState
        s.CI.cbSize = Runtime.InteropServices.Marshal.SizeOf(s.CI)
        If Not GetCursorInfo(s.CI) OrElse s.CI.flags <> CURSOR_SHOWING Then Return Nothing
        If Not GetIconInfo(s.CI.hCursor, s.II) Then Return Nothing

        s.CursorSize = New Size(GetSystemMetrics(SM_CXCURSOR), GetSystemMetrics(SM_CYCURSOR))
        Dim x As Int32 = s.CI.ptScreenPos.X - s.II.xHotspot - rgn.X
        Dim y As Int32 = s.CI.ptScreenPos.Y - s.II.yHotspot - rgn.Y
        s.Location = New Point(Math.Max(x, 0), Math.Max(y, 0))
        s.CursorOffset = New Point(x - s.Location.X, y - s.Location.Y)
        Dim w As Int32 = Math.Min(Math.Min(x + s.CursorSize.Width, rgn.Width) - s.Location.X, CURSORDIMENSION)
        Dim h As Int32 = Math.Min(Math.Min(y + s.CursorSize.Height, rgn.Height) - s.Location.Y, CURSORDIMENSION)
        If w <= 0 OrElse h <= 0 Then
            ' Nothing to draw, so the bitmaps GetIconInfo made are freed here.
            If s.II.hbmColor <> IntPtr.Zero Then DeleteObject(s.II.hbmColor)
            If s.II.hbmMask <> IntPtr.Zero Then DeleteObject(s.II.hbmMask)
            Return Nothing
        End If
        s.DrawSize = New Size(w, h)
        Return s
    End Function

End Class
