' Presents a GDI surface to a window and rebuilds the surface on resize. A size change is only
' recorded at first. Present copies the current surface to the window's handle at the top-left;
' then, if a size is pending, it recreates the render target and surface at that size and signals
' the change again. The window must be an HwndWindow for Present's cast to succeed.
Imports System.Drawing
Imports GraphicsEngine

Public Class GDISwapChain

    Inherits GraphicsSwapChain

    Private m_Surface As GDISurface
    Private m_RenderTarget As GDIRenderTarget
    Private m_PendingSize As GraphicsSize

    Public Overrides Function GetRenderTarget() As GraphicsRenderTarget
        Return m_RenderTarget
    End Function

    Protected Overrides Sub OnSizeChanged()
        m_PendingSize = m_Window.ClientSize
        MyBase.OnSizeChanged()
    End Sub

    Public Overrides Sub Present()
        Using g As Graphics = Graphics.FromHwnd(DirectCast(m_Window, HwndWindow).Handle)
            g.DrawImage(m_Surface.Bitmap, Point.Empty)
        End Using
        If m_PendingSize <> GraphicsSize.Empty Then
            m_Size = m_PendingSize
            m_PendingSize = GraphicsSize.Empty
            CreateSwapChain()
            MyBase.OnSizeChanged()
        End If
    End Sub

    Public Sub New(ByVal dev As GraphicsDevice, ByVal w As GraphicsWindow)
        MyBase.New(dev, w)
        CreateSwapChain()
    End Sub

    Private Sub ClearSwapChain()
        If m_RenderTarget IsNot Nothing Then
            m_RenderTarget.Dispose()
            m_RenderTarget = Nothing
        End If
        m_Surface = Nothing
    End Sub

    ''' <summary>
    ''' Disposes the previous render target, then asks the device's context for a new premultiplied
    ''' one at m_Size.
    ''' </summary>
    Private Sub CreateSwapChain()
        ClearSwapChain()
        Dim props As GraphicsRenderTargetProperties
        props = New GraphicsRenderTargetProperties
        props.Size = m_Size
        props.Quality = GraphicsQuality.Anisotropic
        props.AlphaType = GraphicsAlphaType.Premultiplied
        m_RenderTarget = DirectCast(m_Device.GetContext.CreateRenderTarget(props), GDIRenderTarget)
        m_Surface = DirectCast(m_RenderTarget.Surface, GDISurface)
    End Sub

End Class
