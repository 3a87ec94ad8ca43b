''' <summary>
''' Rectangle with radius-controlled corners: it is filled with the inherited fill brush, red by
''' default, and outlined with the stroke brush. The corner shape comes from a Style property that
''' defaults to Rounded.
''' </summary>
<GraphicsXMLAttribute("Rectangle")>
Public Class RectangleObject
    Inherits RadiusObjectBase

    Public Const CORNER_STYLE_PROPERTY As String = "Style"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        Me.Fill.Color = ColorF.Red
        AddProperty(CORNER_STYLE_PROPERTY, GraphicsCornerStyle.Rounded)
    End Sub

    Public Property CornerStyle() As GraphicsCornerStyle
        Get
            ' The stored enum value is read back through CInt and converted to
            ' GraphicsCornerStyle.
            Return CInt(GetProperty(CORNER_STYLE_PROPERTY).Value)
        End Get
        Set(ByVal value As GraphicsCornerStyle)
            GetProperty(CORNER_STYLE_PROPERTY).Value = value
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        If e.Property.Name = CORNER_STYLE_PROPERTY Then
            Invalidate(InvalidatedType.Render)
        End If
        MyBase.OnPropertyChanged(e)
    End Sub

    Protected Overrides Sub OnRender(ByVal ctx As GraphicsContext)
        Dim c As New GraphicsRectangleProperties
        c.Brush = Me.Fill
        c.Rectangle.X = 0
        c.Rectangle.Y = 0
        c.Rectangle.Width = Me.Width
        c.Rectangle.Height = Me.Height
        c.Radius = Me.Radius
        c.StrokeWidth = Me.StrokeThickness
        c.StrokeStyle = Me.StrokeStyle
        c.CornerStyle = Me.CornerStyle

        ' With a visible stroke, the rectangle is inset by half the stroke and shrunk by the whole
        ' stroke so the outline stays inside the surface. At 100x60 with stroke 4 it becomes (2,
        ' 2, 96, 56).
        If Not Me.StrokeBrush Is Nothing AndAlso Me.StrokeBrush.Type <> GraphicsBrushType.None AndAlso c.StrokeWidth > 0 Then
            c.Rectangle.X = c.StrokeWidth / 2
            c.Rectangle.Y = c.StrokeWidth / 2
            c.Rectangle.Width -= c.StrokeWidth
            c.Rectangle.Height -= c.StrokeWidth
        End If

        ctx.Clear(Me.Surface, ColorF.Transparent)
        ctx.BeginRender(Me.Surface)

        If Not c.Brush Is Nothing Then
            ctx.FillRectangle(c)
        End If

        ' The outline reuses the fill geometry with only the brush swapped, and is skipped when
        ' the thickness is zero.
        If c.StrokeWidth > 0 Then
            c.Brush = Me.StrokeBrush
            If Not c.Brush Is Nothing Then
                ctx.DrawRectangle(c)
            End If
        End If

        ctx.EndRender()
    End Sub
End Class
