''' <summary>
''' Base for output targets tied to a device: subclasses must handle each rendered target, and may
''' react to timeline completion, which is ignored by default.
''' </summary>
Public MustInherit Class GraphicsDestination
    Inherits GraphicsBase

    Protected m_Device As GraphicsDevice

    Public MustOverride Sub FrameRendered(ByVal rt As GraphicsRenderTarget)

    Public Overridable Sub TimelineCompleted()
    End Sub

    Public Sub New(ByVal dev As GraphicsDevice)
        m_Device = dev
    End Sub
End Class
