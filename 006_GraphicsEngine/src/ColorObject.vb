''' <summary>
''' Object that fills a fixed 32 by 32 surface with a single colour, blue by default. It redraws
''' when that colour changes and also reports it through GenerateColor. The colour lives in the
''' "Color" property, and reads cast the stored value back to ColorF.
''' </summary>
<GraphicsXMLAttribute("Color")>
Public Class ColorObject
    Inherits GraphicsObject

    Public Const COLOR_PROPERTY As String = "Color"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(COLOR_PROPERTY, GetType(ColorF))
        Me.Color = ColorF.Blue
    End Sub

    Public Property Color() As ColorF
        Get
            Dim o As Object = GetProperty(COLOR_PROPERTY).Value
            If o Is Nothing Then
                ' An unset property gives the default ColorF instead of throwing on the cast.
                Return Nothing
            Else
                Return CType(o, ColorF)
            End If
        End Get
        Set(ByVal value As ColorF)
            GetProperty(COLOR_PROPERTY).Value = value
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        If e.Property.Name = COLOR_PROPERTY Then
            Invalidate(InvalidatedType.Render)
        End If
        MyBase.OnPropertyChanged(e)
    End Sub

    Protected Overrides Sub OnRender(ByVal ctx As GraphicsContext)
        ' The surface is cleared to the colour with no drawing pass, so the 32 pixel size only
        ' matters to whatever samples the surface.
        ctx.Clear(Me.Surface, Me.Color)
    End Sub

    Protected Overrides ReadOnly Property RenderWidth() As Integer
        Get
            Return 32
        End Get
    End Property

    Protected Overrides ReadOnly Property RenderHeight() As Integer
        Get
            Return 32
        End Get
    End Property

    Public Overrides Function GenerateColor() As ColorF
        Return Me.Color
    End Function
End Class
