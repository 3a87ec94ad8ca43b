''' <summary>
''' Ellipse filling the object's bounds, painted with the inherited fill brush and then outlined
''' with the stroke brush. Its fill defaults to red.
''' </summary>
<GraphicsXMLAttribute("Ellipse")>
Public Class EllipseObject
    Inherits StrokeObjectBase

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        Me.Fill.Color = ColorF.Red
    End Sub

    Protected Overrides Sub OnRender(ByVal ctx As GraphicsContext)
        Dim c As New GraphicsEllipseProperties
        c.Brush = Me.Fill
        ' Centre and radii are half the object size, so the ellipse touches all four edges.
        c.Point.X = Me.Width / 2
        c.Point.Y = Me.Height / 2
        c.Radius.X = Me.Width / 2
        c.Radius.Y = Me.Height / 2
        c.StrokeWidth = Me.StrokeThickness
        c.StrokeStyle = Me.StrokeStyle

        ' With a visible stroke, both radii shrink by half the stroke width so the outline stays
        ' inside the surface. At width 100 and stroke 4, the radius becomes 48 and the stroke's
        ' outer edge lands on 50.
        If Not Me.StrokeBrush Is Nothing AndAlso Me.StrokeBrush.Type <> GraphicsBrushType.None AndAlso c.StrokeWidth > 0 Then
            c.Radius.X -= c.StrokeWidth / 2
            c.Radius.Y -= c.StrokeWidth / 2
        End If

        ctx.Clear(Me.Surface, ColorF.Transparent)
        ctx.BeginRender(Me.Surface)

        If Not c.Brush Is Nothing Then
            ctx.FillEllipse(c)
        End If

        ' The same properties are reused for the outline with only the brush swapped, so the
        ' outline follows the fill's geometry exactly.
        If c.StrokeWidth > 0 Then
            c.Brush = Me.StrokeBrush
            If Not c.Brush Is Nothing Then
                ctx.DrawEllipse(c)
            End If
        End If

        ctx.EndRender()
    End Sub
End Class
