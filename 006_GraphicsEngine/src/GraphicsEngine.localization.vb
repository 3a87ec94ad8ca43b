''' <summary>
''' Event argument carriers: one hands a render target and its context to composition event
''' handlers, the other pairs an object with the property-change event that concerns it.
''' </summary>
Public Class GraphicsCompositionEventArgs
    Inherits EventArgs
    Public RenderTarget As GraphicsRenderTarget
    Public Context As GraphicsContext
    Public Sub New(ByVal rt As GraphicsRenderTarget, ByVal ctx As GraphicsContext)
        Me.RenderTarget = rt
        Me.Context = ctx
    End Sub
End Class

Public Class GraphicsObjectEventArgs
    Inherits EventArgs
    Public [Object] As GraphicsObject
    Public PropertyEvent As GraphicsPropertyEventArgs

    Public Sub New(ByVal ob As GraphicsObject, ByVal e As GraphicsPropertyEventArgs)
        MyBase.New()
        [Object] = ob
        PropertyEvent = e
    End Sub
End Class
