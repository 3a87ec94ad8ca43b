Imports GraphicsEngine

''' <summary>
''' Text resource for the GDI back end; GDIContext.DrawText does the drawing.
''' </summary>
Public Class GDIText

    Inherits GraphicsText

    Private m_Dimensions As GraphicsVector2

    Public Sub New(ByVal props As GraphicsTextProperties)
        MyBase.New(props)
    End Sub

    ''' <summary>
    ''' Measures the text as GDIContext.DrawText lays it out, from the origin to the far edges of
    ''' the glyphs plus the stroke, truncated and padded by 1 as the Direct2D text does.
    ''' </summary>
    Protected Overrides Sub OnTextChanged()
        Dim style As FontStyle = FontStyle.Regular
        If m_Properties.FontWeight >= GraphicsFontWeight.SemiBold Then style = FontStyle.Bold
        Using p As New Drawing2D.GraphicsPath, f As New FontFamily(m_Properties.FontFamily)
            p.AddString(Text, f, style, m_Properties.FontSize, PointF.Empty, Nothing)
            Dim b As RectangleF = p.GetBounds()
            m_Dimensions = New GraphicsVector2(Math.Truncate(b.Right + m_Properties.StrokeThickness) + 1, Math.Truncate(b.Bottom + m_Properties.StrokeThickness) + 1)
        End Using
        MyBase.OnTextChanged()
    End Sub

    Public Overrides Function GetDimensions() As GraphicsVector2
        Return m_Dimensions
    End Function

End Class
