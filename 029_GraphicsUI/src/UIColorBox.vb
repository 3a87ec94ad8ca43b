''' <summary>
''' A hue (across) by saturation (down) box at full value. A click picks the color, keeping the
''' current alpha. ColorChanged is raised for mouse edits only.
''' </summary>
Public Class UIColorBox
    Inherits Control

    Private m_Color As Color
    Private m_Box As Bitmap

    Public Event ColorChanged(sender As Object, e As EventArgs)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
    End Sub

    Public Property Color() As Color
        Get
            Return m_Color
        End Get
        Set(ByVal value As Color)
            m_Color = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Forwarding the press to OnMouseMove lets a single click pick a colour, because e.Button
        ' is Left on the press as well as while dragging.
        OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If e.Button = MouseButtons.Left Then
            Dim c As New HSVA()
            ' x maps linearly to hue and is clamped to 0..359, so the right edge does not wrap
            ' back to red. On a 200-wide box, x=100 gives hue 180.
            c.H = Math.Max(0, Math.Min(359, e.X * 360.0F / Math.Max(1, Width)))
            ' The top row is full saturation and the bottom row is 0. Dividing by Height-1 matches
            ' the painted bitmap, so a click lands on the colour drawn there.
            c.S = 1 - Math.Max(0, Math.Min(1, e.Y / CSng(Math.Max(1, Height - 1))))
            c.V = 1
            ' An empty Color, one that was never set, has alpha 0, so 255 is used to avoid picking
            ' an invisible colour.
            c.A = If(m_Color.IsEmpty, 255, m_Color.A)
            Me.Color = c.ToColor()
            RaiseEvent ColorChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The gradient is rebuilt only when the size changes, because filling it one SetPixel call
        ' at a time is slow.
        If m_Box Is Nothing OrElse m_Box.Size <> Size Then
            If Not m_Box Is Nothing Then m_Box.Dispose()
            m_Box = New Bitmap(Math.Max(1, Width), Math.Max(1, Height))
            For x As Integer = 0 To m_Box.Width - 1
                For y As Integer = 0 To m_Box.Height - 1
                    Dim c As New HSVA() With {.H = x * 360.0F / m_Box.Width, .S = 1 - y / CSng(Math.Max(1, m_Box.Height - 1)), .V = 1, .A = 255}
                    m_Box.SetPixel(x, y, c.ToColor())
                Next
            Next
        End If
        e.Graphics.DrawImageUnscaled(m_Box, 0, 0)
        Dim h As HSVA = HSVA.FromColor(m_Color)
        ' The marker inverts the painting mapping. A colour with V below 1 is still placed by its
        ' hue and saturation alone.
        Dim px As Integer = CInt(h.H * Width / 360), py As Integer = CInt((1 - h.S) * (Height - 1))
        e.Graphics.DrawEllipse(Pens.Black, px - 4, py - 4, 8, 8)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not m_Box Is Nothing Then m_Box.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
