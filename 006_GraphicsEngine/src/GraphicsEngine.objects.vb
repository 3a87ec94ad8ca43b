''' <summary>
''' Triangle shapes. TriangleObjectBase fills green by default and builds a fresh three-point shape
''' on every render within the object's render size. TriangleObject puts the apex at top centre over
''' the full bottom edge. RightTriangleObject sets m_RightAngle, which puts the right angle at the
''' bottom-left corner. NullFrame is a frame constructed with both sizes zero.
''' </summary>
<GraphicsXMLAttribute("Triangle", True)> _
Public Class TriangleObject
    Inherits TriangleObjectBase
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub
End Class

<GraphicsXMLAttribute("RightTriangle", True)> _
Public Class RightTriangleObject
    Inherits TriangleObjectBase

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        m_RightAngle = True
    End Sub
End Class

Public MustInherit Class TriangleObjectBase
    Inherits StrokeObjectBase

    Protected m_RightAngle As Boolean = False

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        Fill.Color = ColorF.Green
    End Sub

    Private Function CalculatePadding(ByVal r As GraphicsRectangleF, ByVal sw As Single) As GraphicsRectangleF
        sw /= 2

        Dim a As Single = CSng(System.Math.Atan2(r.Width / 2, r.Height))
        Dim wx As Single = sw
        wx /= System.Math.Sin(a)

        Dim b As Double = Math.PI / 2.0# - a
        Dim wy As Single = sw
        wy /= System.Math.Sin(b)

        Return New GraphicsRectangleF(wy, wx, wy * 2, wx + sw)
    End Function

    Protected Overloads Overrides Sub OnRender(ByVal ctx As GraphicsEngine.GraphicsContext)
        Dim propDraw As New GraphicsDrawShapeProperties
        propDraw.FillBrush = Fill
        propDraw.StrokeBrush = StrokeBrush
        propDraw.StrokeWidth = StrokeThickness
        propDraw.StrokeStyle = StrokeStyle

        Dim r As New GraphicsRectangleF(0, 0, RenderWidth, RenderHeight)

        ' A zero or negative size returns before the clear, so the surface keeps whatever it held
        ' before.
        If r.Width <= 0 Or r.Height <= 0 Then Exit Sub

        Using s As New GraphicsShape(m_Composition)
            Dim p As New GraphicsShapeProperties
            If m_RightAngle Then
                ' The points are top-left, bottom-left and bottom-right, which puts the right
                ' angle at the bottom-left corner.
                p.Points = New GraphicsVector2() {New GraphicsVector2(r.Left, r.Top), New GraphicsVector2(r.Left, r.Bottom), New GraphicsVector2(r.Right, r.Bottom)}
            Else
                ' The points are bottom-left, bottom-right and the top centre point.
                p.Points = New GraphicsVector2() {New GraphicsVector2(r.Left, r.Bottom), New GraphicsVector2(r.Right, r.Bottom), New GraphicsVector2(r.X + r.Width / 2, r.Top)}
            End If
            s.FromProperties(p)
            propDraw.Shape = s

            ' The surface is cleared to transparent so the area outside the triangle shows what
            ' lies beneath.
            ctx.Clear(Surface, ColorF.Transparent)

            ctx.BeginRender(Surface)
            ctx.DrawFillShape(propDraw)
            ctx.EndRender()
        End Using
    End Sub
End Class

Public Class NullFrame
    Inherits GraphicsFrame

    Public Sub New()
        MyBase.New(0, 0)
    End Sub

End Class
