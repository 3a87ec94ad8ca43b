''' <summary>
''' Places a linear gradient inside a target box: the start and end points are fractions of the box
''' size, scaled and then shifted by the box origin. For a box at (10, 20) of size 200 by 100, a
''' start of (0.5, 1) becomes (110, 120).
''' </summary>
Public Class D2D1LinearGradientBrush
    Inherits D2D1Brush

    Public Sub New(ByVal b As ID2D1Brush, ByVal props As GraphicsEngine.GraphicsBrushProperties)
        MyBase.New(b, props)
    End Sub
#Region "Resize"
    Public Overrides Sub Resize(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        Dim start As New D2D1_POINT_2F()
        start.x = m_Properties.StartPoint.X * width
        start.y = m_Properties.StartPoint.Y * height
        Dim [end] As New D2D1_POINT_2F()
        [end].x = m_Properties.EndPoint.X * width
        [end].y = m_Properties.EndPoint.Y * height
        start.x += x
        start.y += y
        [end].x += x
        [end].y += y
        m_Brush.SetStartPoint(start)
        m_Brush.SetEndPoint([end])
        SetDefaultOffset(width, height)
    End Sub
#End Region

End Class
