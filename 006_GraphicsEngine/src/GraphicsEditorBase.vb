''' <summary>
''' Abstract editor base that keeps the composition passed to its constructor; subclasses must
''' implement both Render and Compose for a GraphicsContext.
''' </summary>
Public MustInherit Class GraphicsEditorBase
    Inherits GraphicsBase

    Public MustOverride Sub Render(ByVal ctx As GraphicsContext)
    Public MustOverride Sub Compose(ByVal ctx As GraphicsContext)

    Protected m_Composition As GraphicsCompositionRenderBase

    Public Sub New(ByVal c As GraphicsCompositionRenderBase)
        m_Composition = c
    End Sub

End Class
