''' <summary>
''' Supplies a graphics context whose rendering, composing and drawing calls all do nothing, so code
''' that drives a context can run without producing any output.
''' </summary>
Public Class DummyContext
    Inherits GraphicsContext

    Public Sub New(dev As DummyDevice)
        MyBase.New(dev)
    End Sub


    ''' <summary>
    ''' No state is kept between these calls, so unbalanced or nested Begin/End pairs go through
    ''' without error.
    ''' </summary>
    Public Overrides Sub BeginRender(s As GraphicsSurface)
    End Sub

    Public Overrides Sub EndRender()
    End Sub

    Public Overrides Sub BeginCompose(rt As GraphicsRenderTarget)
    End Sub

    Public Overrides Sub EndCompose()
    End Sub

    ''' <summary>
    ''' Every drawing call ignores its arguments, so any input, including Nothing, is accepted and
    ''' nothing is drawn.
    ''' </summary>
    Public Overrides Sub Clear(s As GraphicsSurface, c As ColorF)
    End Sub
    Public Overrides Sub CopySurface(src As GraphicsSurface, dst As GraphicsSurface)
    End Sub
    Public Overrides Sub DrawBitmap(props As GraphicsBitmapProperties)
    End Sub
    Public Overrides Sub DrawText(t As GraphicsText, x As Single, y As Single)
    End Sub
    Public Overrides Sub DrawRectangle(props As GraphicsRectangleProperties)
    End Sub
    Public Overrides Sub FillRectangle(props As GraphicsRectangleProperties)
    End Sub
    Public Overrides Sub DrawModel(props As GraphicsModelProperties)
    End Sub
    Public Overrides Sub DrawEllipse(props As GraphicsEllipseProperties)
    End Sub
    Public Overrides Sub FillEllipse(props As GraphicsEllipseProperties)
    End Sub
    Public Overrides Sub DrawLine(props As GraphicsLineProperties)
    End Sub
    Public Overrides Sub DrawEffect(props As GraphicsDrawEffectProperties)
    End Sub

    Public Overrides Sub DrawFillShape(props As GraphicsDrawShapeProperties)
    End Sub

    Public Overrides Function CreateRenderTarget(props As GraphicsRenderTargetProperties) As GraphicsRenderTarget
        Throw New NotImplementedException()
    End Function
End Class
