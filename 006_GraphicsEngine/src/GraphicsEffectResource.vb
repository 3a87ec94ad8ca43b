''' <summary>
''' Base for device-created effect resources: it keeps the GraphicsEffectProperties it was built
''' from, exposes them read-only through Properties, and leaves input wiring and output retrieval to
''' subclasses, while Render does nothing unless overridden.
''' </summary>
Public MustInherit Class GraphicsEffectResource : Inherits GraphicsResource
  Protected m_Properties As GraphicsEffectProperties

  Public MustOverride Sub SetInput(ByVal index As Integer, ByVal src As GraphicsEffectSurface)
  Public MustOverride Function GetOutput() As GraphicsEffectSurface

  Public Sub New(ByVal props As GraphicsEffectProperties)
    m_Properties = props
  End Sub

  Public ReadOnly Property Properties As GraphicsEffectProperties
    Get
      Return m_Properties
    End Get
  End Property

  Public Overridable Sub Render()

  End Sub

End Class
