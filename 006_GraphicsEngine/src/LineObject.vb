''' <summary>
''' Straight line drawn with the inherited stroke brush between two end points. The points are given
''' as fractions of the object's size, and the fill brush is not drawn. By default the line runs
''' from (0,0) to (1,0), red, with thickness 2.
''' </summary>
<GraphicsXMLAttribute("Line")>
Public Class LineObject
    Inherits StrokeObjectBase

    Public Const START_POINT_PROPERTY As String = "StartPoint"
    Public Const END_POINT_PROPERTY As String = "EndPoint"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(START_POINT_PROPERTY, New GraphicsVector2(0, 0))
        AddProperty(END_POINT_PROPERTY, New GraphicsVector2(1, 0))
        Me.StrokeBrush.Color = ColorF.Red
        Me.StrokeThickness = 2
    End Sub

    Public Property StartPoint() As GraphicsVector2
        Get
            Dim o As Object = GetProperty(START_POINT_PROPERTY).Value
            If o Is Nothing Then
                Return Nothing
            Else
                Return CType(o, GraphicsVector2)
            End If
        End Get
        Set(ByVal value As GraphicsVector2)
            GetProperty(START_POINT_PROPERTY).Value = value
        End Set
    End Property

    Public Property EndPoint() As GraphicsVector2
        Get
            Dim o As Object = GetProperty(END_POINT_PROPERTY).Value
            If o Is Nothing Then
                Return Nothing
            Else
                Return CType(o, GraphicsVector2)
            End If
        End Get
        Set(ByVal value As GraphicsVector2)
            GetProperty(END_POINT_PROPERTY).Value = value
        End Set
    End Property

    Protected Overrides Sub OnRender(ByVal ctx As GraphicsContext)
        ctx.Clear(Me.Surface, ColorF.Transparent)
        ctx.BeginRender(Me.Surface)

        Dim c As New GraphicsLineProperties
        c.Brush = Me.StrokeBrush
        c.StrokeWidth = Me.StrokeThickness
        c.StrokeStyle = Me.StrokeStyle

        Dim d As GraphicsVector = Me.Dimensions

        ' The drawable area is reduced by twice the stroke width and then offset by one stroke
        ' width, leaving a margin of one stroke width on every side. For a 100x50 object with
        ' stroke 2, d is 96x46; (0,0) maps to (2,2) and (1,0) to (98,2).
        d.X -= c.StrokeWidth * 2
        d.Y -= c.StrokeWidth * 2

        c.Point0 = Me.StartPoint
        c.Point0.X *= d.X
        c.Point0.Y *= d.Y
        c.Point0.X += c.StrokeWidth
        c.Point0.Y += c.StrokeWidth
        c.Point1 = Me.EndPoint
        c.Point1.X *= d.X
        c.Point1.Y *= d.Y
        c.Point1.X += c.StrokeWidth
        c.Point1.Y += c.StrokeWidth

        ' Nothing is drawn when the thickness is zero or there is no stroke brush.
        If c.StrokeWidth > 0 Then
            c.Brush = Me.StrokeBrush
            If Not c.Brush Is Nothing Then
                ctx.DrawLine(c)
            End If
        End If

        ctx.EndRender()
    End Sub
End Class
