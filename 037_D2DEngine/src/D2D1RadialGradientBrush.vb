''' <summary>
''' Places a radial gradient in a target box by scaling the fractional centre, origin offset and
''' radii by the box size. Only the centre is shifted by the box origin, because the origin offset
''' is relative to the centre. A 200 by 100 box at (10, 20) with centre and radius (0.5, 0.5) gives
''' centre (110, 70) and radii 100 and 50.
''' </summary>
Public Class D2D1RadialGradientBrush
    Inherits D2D1Brush

    Private m_R As ID2D1RadialGradientBrush
    Public Sub New(ByVal b As ID2D1Brush, ByVal props As GraphicsEngine.GraphicsBrushProperties)
        MyBase.New(b, props)
        m_R = DirectCast(b, ID2D1RadialGradientBrush)
    End Sub
#Region "Resize"
    Public Overrides Sub Resize(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        Dim p As New D2D1_POINT_2F()
        p.x = m_Properties.Center.X * width
        p.y = m_Properties.Center.Y * height
        p.x += x
        p.y += y
        m_R.SetCenter(p)
        p.x = m_Properties.CenterOffset.X * width
        p.y = m_Properties.CenterOffset.Y * height
        m_R.SetGradientOriginOffset(p)
        p.x = m_Properties.Radius.X * width
        p.y = m_Properties.Radius.Y * height
        m_R.SetRadiusX(p.x)
        m_R.SetRadiusY(p.y)
        SetDefaultOffset(width, height)
    End Sub
#End Region

End Class
