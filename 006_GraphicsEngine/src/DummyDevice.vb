''' <summary>
''' Acts as a graphics device that draws nothing. It hands out a single shared DummyContext and
''' DummyUserInterface, and it returns placeholder surfaces and fixed-size bitmap resources. Every
''' other resource factory returns Nothing or an empty array, so callers get objects they can pass
''' along but cannot render.
''' </summary>
Public Class DummyDevice
    Inherits GraphicsDevice

    ''' <summary>
    ''' The field initializer runs after the base constructor, so passing Me here gives the context
    ''' a device that is already built. Every GetContext call returns this same instance.
    ''' </summary>
    Private m_Context As New DummyContext(Me)
    Private m_UI As New DummyUserInterface
    Public Sub New(fps As GraphicsRational)
        MyBase.New(fps)
    End Sub

    Public Overrides Function CreateSurface(props As GraphicsSurfaceProperties) As GraphicsSurface
        Return New DummySurface(props)
    End Function
    Public Overrides Function CreateVertexBuffer(v As GraphicsVertexDescription) As GraphicsVertexBufferResource
        Return Nothing
    End Function
    Public Overrides Function CreateTransform(props As GraphicsTransformProperties) As GraphicsTransformResource
        Return Nothing
    End Function
    Public Overrides Function GetContext() As GraphicsContext
        Return m_Context
    End Function

    Public Overrides Function CreateBitmap(filename As String) As GraphicsBitmapResource
        ' The file is never read, and the bitmap always reports 100 by 100 whatever the image
        ' holds.
        Return New GraphicsBitmapResource(New GraphicsSize(100, 100), filename)
    End Function
    ''' <summary>
    ''' The stream is not read, and the size is fixed at 100 by 100.
    ''' </summary>
    Public Overrides Function CreateBitmap(filename As String, s As IO.Stream) As GraphicsBitmapResource
        Return New GraphicsBitmapResource(New GraphicsSize(100, 100), filename)
    End Function
    Public Overrides Function CreateBitmap(s As GraphicsSurface) As GraphicsBitmapResource
        Return New GraphicsBitmapResource(New GraphicsSize(100, 100), Nothing)
    End Function
    Public Overrides Function CreateBitmap(props As GraphicsBitmapGeneratorProperties) As GraphicsBitmapResource
        ' Only this overload takes its size from the request, so generated bitmaps keep the width
        ' and height they asked for.
        Return New GraphicsBitmapResource(New GraphicsSize(props.Size.Width, props.Size.Height), Nothing)
    End Function

    Public Overrides Function CreateText(props As GraphicsTextProperties) As GraphicsText
        Return Nothing
    End Function
    Public Overrides Function CreateBrush(props As GraphicsBrushProperties) As GraphicsBrushResource
        Return Nothing
    End Function
    Public Overrides Function CreateSwapChain(w As GraphicsWindow) As GraphicsSwapChain
        Return Nothing
    End Function
    Public Overrides Function CreateStrokeStyle(props As GraphicsStrokeStyleProperties) As GraphicsStrokeStyleResource
        Return Nothing
    End Function
    Public Overrides Function CreateEffect(props As GraphicsEffectProperties) As GraphicsEffectResource
        Return Nothing
    End Function

    Public Overrides Function CreateEffectsSurface(s As GraphicsSurface) As GraphicsEffectSurface
        Return Nothing
    End Function

    Public Overrides Function GetFontFamilyNames() As String()
        ' An empty array rather than Nothing, so callers can loop over the result without a null
        ' check.
        Return New String() {}
    End Function

    Public Overrides Function CreateTextVertex(props As GraphicsTextPropertiesBase, text As String) As GraphicsVertexDescription
        Return Nothing
    End Function

    Public Overrides Function GetUserInterface() As GraphicsUserInterface
        Return m_UI
    End Function

    Public Overrides Function CreateShape(props As GraphicsShapeProperties) As GraphicsShapeResource
        Return Nothing
    End Function

    Public Overrides Function GetFonts() As GraphicsFont()
        Return New GraphicsFont() {}
    End Function
End Class
