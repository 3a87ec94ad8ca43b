''' <summary>
''' Renders a checkerboard of 24-pixel squares in two configurable colours onto the object's
''' surface. Changing either colour property invalidates the render. OnRender clears the surface,
''' fills the squares row by row, then passes on to the base render.
''' </summary>
<GraphicsXMLAttribute("Grid", False)> _
Public Class GridObject
    Inherits GraphicsObject

    Public Const LIGHT_COLOR_PROPERTY As String = "LightColor"
    Public Const DARK_COLOR_PROPERTY As String = "DarkColor"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)

        AddProperty(LIGHT_COLOR_PROPERTY, GetType(ColorF))
        AddProperty(DARK_COLOR_PROPERTY, GetType(ColorF))

        LightColor = ColorF.LightestGray
        DarkColor = ColorF.DarkGray
    End Sub

    Public Property LightColor As ColorF
        Get
            Dim v As Object = GetProperty(LIGHT_COLOR_PROPERTY).Value
            ' An unset property yields ColorF's default value rather than a failed cast.
            If v Is Nothing Then
                Return Nothing
            Else
                Return CType(v, ColorF)
            End If
        End Get
        Set(ByVal value As ColorF)
            GetProperty(LIGHT_COLOR_PROPERTY).Value = value
        End Set
    End Property

    Public Property DarkColor As ColorF
        Get
            Dim v As Object = GetProperty(DARK_COLOR_PROPERTY).Value
            If v Is Nothing Then
                Return Nothing
            Else
                Return CType(v, ColorF)
            End If
        End Get
        Set(ByVal value As ColorF)
            GetProperty(DARK_COLOR_PROPERTY).Value = value
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        Dim p As GraphicsProperty = e.Property

        ' Only colour changes force a re-render; every change still goes on to the base.
        If p.Name = LIGHT_COLOR_PROPERTY Or p.Name = DARK_COLOR_PROPERTY Then
            Invalidate(InvalidatedType.Render)
        End If

        MyBase.OnPropertyChanged(e)
    End Sub

    Protected Overrides Sub OnRender(ByVal ctx As GraphicsContext)
        ctx.Clear(Surface, ColorF.Transparent)
        ctx.BeginRender(Surface)

        Dim s As GraphicsSize = Surface.Size
        Dim p As Boolean = False
        Dim p1 As Boolean = False
        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim size As Integer = 24

        Dim r As GraphicsRectangleProperties = Nothing
        Using b1 As GraphicsBrush = New GraphicsBrush(m_Composition), b2 As GraphicsBrush = New GraphicsBrush(m_Composition)
            b1.Type = GraphicsBrushType.Color
            b1.Color = LightColor

            b2.Type = GraphicsBrushType.Color
            b2.Color = DarkColor

            While y < s.Height
                ' Flipping p1 once per row makes each row start on the opposite colour, e.g. row 0
                ' starts dark and row 1 starts light.
                p1 = Not p1
                p = p1

                ' Squares start at multiples of 24 until the edge is passed, so the last column
                ' and row may extend past the surface; a surface 100 wide gets squares at 0, 24,
                ' 48, 72 and 96.
                While x < s.Width
                    r.Rectangle = New GraphicsRectangleF(x, y, size, size)

                    If p Then
                        r.Brush = b2
                    Else
                        r.Brush = b1
                    End If

                    ctx.FillRectangle(r)
                    x = x + size
                    ' Alternates the colour along the row.
                    p = Not p
                End While

                y = y + size
                ' Returns to the left edge for the next row.
                x = 0
            End While
        End Using

        ctx.EndRender()

        MyBase.OnRender(ctx)
    End Sub
End Class
