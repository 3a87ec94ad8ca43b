''' <summary>
''' A labelled slider from 0 to Maximum. ValueChanged is raised for mouse and key edits only.
''' </summary>
Public Class UIColorSlider
    Inherits Control

    Private m_Label As String
    Private m_Maximum As Integer = 255
    Private m_Value As Integer

    Public Event ValueChanged(sender As Object, e As EventArgs)

    Public Sub New()
        ' UserPaint with double buffering leaves all drawing to OnPaint without flicker.
        ' Selectable lets the Focus call in OnMouseDown take keyboard focus, which is what routes
        ' the arrow keys to OnKeyDown.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.Selectable, True)
        ForeColor = Color.White
    End Sub

    Public Property Label() As String
        Get
            Return m_Label
        End Get
        Set(ByVal value As String)
            m_Label = value
            Invalidate()
        End Set
    End Property

    Public Property Maximum() As Integer
        Get
            Return m_Maximum
        End Get
        Set(ByVal value As Integer)
            m_Maximum = value
            Invalidate()
        End Set
    End Property

    Public Property Value() As Integer
        Get
            Return m_Value
        End Get
        Set(ByVal value As Integer)
            ' Clamps to 0..Maximum: with Maximum 255, 300 is stored as 255 and -5 as 0. Setting
            ' Value from code only repaints; ValueChanged comes from SetFromUser.
            m_Value = Math.Max(0, Math.Min(m_Maximum, value))
            Invalidate()
        End Set
    End Property

    Private Function TrackBounds() As Rectangle
        ' The track starts 20 px in and leaves 40 px on the right for the number, and it is 6 px
        ' tall and centred vertically. For a 200x30 control this gives (20, 12, 140, 6).
        Return New Rectangle(20, Height \ 2 - 3, Width - 60, 6)
    End Function

    Private Sub SetFromUser(ByVal v As Integer)
        v = Math.Max(0, Math.Min(m_Maximum, v))
        ' Comparing after the clamp means dragging past either end, or pressing an arrow at a
        ' limit, raises no event.
        If v <> m_Value Then
            Value = v
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Focus()
        ' Passing the down event to the move handler makes a click jump the thumb to the pointer,
        ' because the Left button is already reported as pressed.
        OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If e.Button = MouseButtons.Left Then
            Dim r As Rectangle = TrackBounds()
            ' Maps the pointer to a value. With the track at X 20, width 140 and Maximum 255, e.X
            ' 90 gives 70*255/140 = 127.5, which CInt rounds to even as 128. Math.Max keeps the
            ' divisor at least 1 when the control is 60 px wide or less.
            SetFromUser(CInt((e.X - r.X) * m_Maximum / Math.Max(1, r.Width)))
        End If
    End Sub

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        ' Without this, Left and Right are treated as navigation keys that move focus and never
        ' reach OnKeyDown.
        Return keyData = Keys.Left OrElse keyData = Keys.Right OrElse MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Left Then SetFromUser(m_Value - 1)
        If e.KeyCode = Keys.Right Then SetFromUser(m_Value + 1)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim r As Rectangle = TrackBounds()
        Using b As New SolidBrush(ForeColor)
            e.Graphics.DrawString(m_Label, Font, b, 2, r.Y - 4)
            e.Graphics.DrawString(m_Value.ToString(), Font, b, r.Right + 8, r.Y - 4)
        End Using
        e.Graphics.FillRectangle(Brushes.DimGray, r)
        ' This is the inverse of the mouse mapping: value 128 gives 20 + CInt(128*140/255) = 20 +
        ' 70 = 90. Math.Max avoids dividing by zero when Maximum is 0.
        Dim x As Integer = r.X + CInt(m_Value * r.Width / Math.Max(1, m_Maximum))
        ' The thumb is 5 px wide, centred on x, and reaches 5 px above and below the track.
        e.Graphics.FillRectangle(Brushes.White, x - 2, r.Y - 5, 5, r.Height + 10)
    End Sub

End Class
