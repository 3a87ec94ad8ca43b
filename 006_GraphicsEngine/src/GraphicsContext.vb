''' <summary>
''' Declares the drawing backend that a device supplies. It has render-target creation, a render
''' phase (BeginRender/EndRender on a surface), a compose phase (BeginCompose/EndCompose on a render
''' target) and the primitive draw calls made between them. The composition calls BeginCompose,
''' CreateRenderTarget and EndCompose on it. Flush and the mask pair do nothing unless a subclass
''' overrides them. SyncRoot is a public lock object that callers can share to keep users of one
''' context apart.
''' </summary>
Public MustInherit Class GraphicsContext
   Inherits GraphicsBase

   Protected m_Device As GraphicsDevice
   Public SyncRoot As New Object

   Public MustOverride Function CreateRenderTarget(ByVal props As GraphicsRenderTargetProperties) As GraphicsRenderTarget
   Public MustOverride Sub BeginRender(ByVal s As GraphicsSurface)
   Public MustOverride Sub EndRender()
   Public MustOverride Sub BeginCompose(ByVal rt As GraphicsRenderTarget)
   Public MustOverride Sub EndCompose()
   Public MustOverride Sub Clear(ByVal s As GraphicsSurface, ByVal c As ColorF)
   Public MustOverride Sub CopySurface(ByVal src As GraphicsSurface, ByVal dst As GraphicsSurface)
   Public MustOverride Sub DrawBitmap(ByVal props As GraphicsBitmapProperties)
   Public MustOverride Sub DrawText(ByVal t As GraphicsText, ByVal x As Single, ByVal y As Single)
   Public MustOverride Sub DrawRectangle(ByVal props As GraphicsRectangleProperties)
   Public MustOverride Sub FillRectangle(ByVal props As GraphicsRectangleProperties)
   Public MustOverride Sub DrawModel(ByVal props As GraphicsModelProperties)
   Public MustOverride Sub DrawEllipse(ByVal props As GraphicsEllipseProperties)
   Public MustOverride Sub FillEllipse(ByVal props As GraphicsEllipseProperties)
   Public MustOverride Sub DrawLine(ByVal props As GraphicsLineProperties)
   Public MustOverride Sub DrawEffect(ByVal props As GraphicsDrawEffectProperties)
   Public MustOverride Sub DrawFillShape(ByVal props As GraphicsDrawShapeProperties)

   Public Sub New(ByVal dev As GraphicsDevice)
      m_Device = dev
   End Sub

   Public Overridable Sub Flush()
   End Sub

   Public Overridable Sub BeginDrawMask()
   End Sub

   Public Overridable Sub EndDrawMask()
   End Sub
End Class
