''' <summary>
''' Ties a device to a window and tracks the window's client size, while subclasses supply the
''' render target and presentation. When the window raises ClientSizeChanged, the cached size is
''' refreshed before SizeChanged is raised, so handlers already read the new Size. Disposing clears
''' the window reference, which also detaches the WithEvents handler.
''' </summary>
Public MustInherit Class GraphicsSwapChain
    Inherits GraphicsBase

    Public Event SizeChanged(ByVal sender As Object, ByVal e As EventArgs)
    Protected m_Device As GraphicsDevice
    Protected WithEvents m_Window As GraphicsWindow
    Protected m_Size As GraphicsSize
    Public Sub New(ByVal dev As GraphicsDevice, ByVal w As GraphicsWindow)
        m_Device = dev
        m_Window = w
        ' The size is captured once here; after that it changes only through the window's
        ' ClientSizeChanged event.
        m_Size = w.ClientSize
    End Sub

    Protected Overridable Sub OnSizeChanged()
        RaiseEvent SizeChanged(Me, EventArgs.Empty)
    End Sub

    Public MustOverride Function GetRenderTarget() As GraphicsRenderTarget

    Public MustOverride Sub Present()

    Public ReadOnly Property Size As GraphicsSize
        Get
            Return m_Size
        End Get
    End Property

    Public ReadOnly Property Window As GraphicsWindow
        Get
            Return m_Window
        End Get
    End Property

    Public ReadOnly Property Device As GraphicsDevice
        Get
            Return m_Device
        End Get
    End Property

    Protected Overrides Sub DisposeInternal()
        m_Window = Nothing
        MyBase.DisposeInternal()
    End Sub

    Private Sub m_Window_ClientSizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_Window.ClientSizeChanged
        m_Size = m_Window.ClientSize

        OnSizeChanged()
    End Sub


End Class
