''' <summary>
''' Renders text as 3D geometry. OnRender fills the surface with the Fill brush, builds text layout
''' settings from the object's properties, and has the device create vertex data for the text.
''' SetText stores the formatted text and invalidates only when it changes.
''' </summary>
<GraphicsXMLAttribute("Text3D", True)> _
Public Class Text3DObject
    Inherits TextObjectBase

    Private m_Text As String

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)

        Depth = 20
        Fill.Color = ColorF.Blue
    End Sub

    Protected Overrides Sub OnRender(ByVal ctx As GraphicsContext)
        Dim r As GraphicsRectangleProperties = Nothing
        r.Brush = Fill
        r.Rectangle.X = 0
        r.Rectangle.Y = 0
        r.Rectangle.Width = Width
        r.Rectangle.Height = Height

        ctx.Clear(Surface, ColorF.Transparent)
        ctx.BeginRender(Surface)
        ' Without a fill brush the surface is left just cleared.
        If r.Brush IsNot Nothing Then
            ctx.FillRectangle(r)
        End If
        ctx.EndRender()

        Dim t As GraphicsTextPropertiesBase = New GraphicsTextPropertiesBase()
        t.FontFamily = FontFamily
        t.FontSize = FontSize
        t.FontStyle = FontStyle
        t.FontWeight = FontWeight
        t.VerticalAlign = VerticalAlign
        t.TextAlign = TextAlign
        t.Width = Width
        t.Height = Height
        t.Depth = Depth
        t.Effect = TextEffect
        t.LineSpacing = LineSpacing
        t.LetterSpacing = LetterSpacing
        t.ImportDecorations(TextDecorations)
        t.WordWrapping = WordWrapping
        t.ReadingDirection = ReadingDirection

        ' The text geometry is rebuilt on every render, so any property copied above takes effect
        ' at the next render.
        Geometry.CustomVertexDescription = m_Composition.Device.CreateTextVertex(t, m_Text)
    End Sub

    Protected Overrides Sub SetText(ByVal value As String)
        Dim s As String = FormatText(value)
        If s <> m_Text Then
            m_Text = s

            Invalidate(InvalidatedType.Render)
        End If
    End Sub

    Protected Overrides Sub ResetText()
        ' Invalidates without touching m_Text, so the same text is rebuilt with the current
        ' settings.
        Invalidate(InvalidatedType.Render)
    End Sub
End Class
