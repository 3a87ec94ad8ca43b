''' <summary>
''' Wraps a Direct2D brush and releases it on dispose. Solid brushes keep this base; the gradient and
''' bitmap brushes override Resize to fit themselves to the area being drawn.
''' </summary>
Public Class D2D1Brush
    Inherits GraphicsEngine.GraphicsBrushResource

#Region "Variables"
    Protected m_Brush As ID2D1Brush
#End Region

#Region "Constructor"
    Public Sub New(ByVal b As ID2D1Brush, ByVal props As GraphicsEngine.GraphicsBrushProperties)
        MyBase.New(props)
        m_Brush = b
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Brush As ID2D1Brush
        Get
            Return m_Brush
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' x and y give the top-left of the area, width and height its size.
    ''' </summary>
    Public Overridable Sub Resize(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
    End Sub

    ''' <summary>
    ''' Moves the brush by its Offset property, in pixels. Example: an Offset of (10, 0) shifts a
    ''' gradient 10 pixels to the right.
    ''' </summary>
    Protected Sub SetDefaultOffset(ByVal width As Single, ByVal height As Single)
        Dim m As D2D1_MATRIX_3X2_F = Nothing
        D2D1.D2D1MakeTranslationMatrix(m_Properties.Offset.X, m_Properties.Offset.Y, m)
        m_Brush.SetTransform(m)
    End Sub

    Protected Overrides Sub DisposeInternal()
        If m_Brush IsNot Nothing Then
            Runtime.InteropServices.Marshal.ReleaseComObject(m_Brush)
            m_Brush = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
#End Region

End Class

''' <summary>
''' A bitmap brush keeps its bitmap alive for as long as the brush exists.
''' </summary>
Public Class D2D1BitmapBrush
    Inherits D2D1Brush

    Private m_Bitmap As D2D1Bitmap

    Public Sub New(ByVal b As ID2D1Brush, ByVal props As GraphicsEngine.GraphicsBrushProperties, ByVal bmp As D2D1Bitmap)
        MyBase.New(b, props)
        m_Bitmap = bmp
    End Sub

    ''' <summary>
    ''' Stretches the bitmap over the area, times BitmapScale, and moves it to x, y plus Offset.
    ''' Example: a 100 by 50 bitmap over a 200 by 100 area at scale (1, 1) is drawn at twice its
    ''' size.
    ''' </summary>
    Public Overrides Sub Resize(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        Dim sz As GraphicsEngine.GraphicsSize = m_Bitmap.Size
        If sz.Width <= 0 Or sz.Height <= 0 Then Return
        Dim scale As GraphicsEngine.GraphicsVector2 = m_Properties.BitmapScale
        If scale = GraphicsEngine.GraphicsVector2.Zero Then scale = New GraphicsEngine.GraphicsVector2(1, 1)
        Dim m As New D2D1_MATRIX_3X2_F
        m._11 = width / sz.Width * scale.X
        m._22 = height / sz.Height * scale.Y
        m._31 = x + m_Properties.Offset.X
        m._32 = y + m_Properties.Offset.Y
        m_Brush.SetTransform(m)
    End Sub

End Class
