' Render target for this backend; passes surface, quality and alpha type unchanged to its base.
Imports GraphicsEngine

Public Class GDIRenderTarget

    Inherits GraphicsRenderTarget

    Public Sub New(ByVal s As GraphicsSurface, ByVal q As GraphicsQuality, ByVal alphaType As GraphicsAlphaType)
        MyBase.New(s, q, alphaType)
    End Sub

End Class
