' Presents Direct3D 11 rendering into a window through a single-buffer DXGI swap chain and exposes
' its back buffer as a render target. CreateSwapChain builds the chain, a surface over buffer 0
' and a render target on that surface, and ClearSwapChain tears all three down again. Resizes are
' deferred: OnSizeChanged only records the client size, and the next Present rebuilds everything
' at that size after the current frame has been shown.
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI
Public Class D3D11SwapChain
    Inherits GraphicsEngine.GraphicsSwapChain

    Private m_SwapChain As SwapChain
    Private m_Surface As D3D11Surface
    Private m_RenderTarget As D3D11RenderTarget
    Private m_Device11 As D3D11Device
    Private m_PendingSize As GraphicsEngine.GraphicsSize

    Public Sub New(d As D3D11Device, w As HwndWindow)

        MyBase.New(d, w)


        m_Device11 = d
        ' Relies on the base constructor having already set m_Size, m_Device and m_Window, because
        ' CreateSwapChain reads them.
        CreateSwapChain()


    End Sub

    Private Sub CreateSwapChain()

        ' Disposing first lets the same routine serve both construction and rebuilds; on the first
        ' call all three fields are Nothing and nothing is released.
        ClearSwapChain()

        Dim win As HwndWindow = m_Window


        Dim swapChainDescription As New SwapChainDescription() With
        {.BufferCount = 1, _
         .Flags = SwapChainFlags.None, _
         .IsWindowed = True, _
         .ModeDescription = New ModeDescription(m_Size.Width, m_Size.Height, New Rational(m_Device.FrameRate.Numerator, m_Device.FrameRate.Denominator), Format.B8G8R8A8_UNorm), _
         .OutputHandle = win.Handle, _
         .SwapEffect = SwapEffect.Discard, _
         .SampleDescription = New SampleDescription(1, 0), _
         .Usage = Usage.RenderTargetOutput}

        m_SwapChain = New SwapChain(m_Device11.Device.Factory, m_Device11.Device, swapChainDescription)

        Dim props As New GraphicsEngine.GraphicsSurfaceProperties
        props.Type = GraphicsEngine.GraphicsSurfaceType.SwapChain
        props.Size = m_Size
        m_Surface = New D3D11Surface(m_Device11, props, Direct3D11.Resource.FromSwapChain(Of Direct3D11.Texture2D)(m_SwapChain, 0))


        m_RenderTarget = New D3D11RenderTarget(DirectCast(m_Device, D3D11Device), m_Surface, GraphicsEngine.GraphicsQuality.Point, GraphicsEngine.GraphicsAlphaType.Ignore, False)


    End Sub

    Protected Overrides Sub DisposeInternal()
        ClearSwapChain()
        MyBase.DisposeInternal()
    End Sub

    Private Sub ClearSwapChain()

        ' The render target and surface sit on the swap chain's buffer, so they are released
        ' before the chain itself.
        If m_RenderTarget IsNot Nothing Then
            m_RenderTarget.Dispose()
            m_RenderTarget = Nothing
        End If

        If m_Surface IsNot Nothing Then
            m_Surface.Dispose()
            m_Surface = Nothing
        End If

        If m_SwapChain IsNot Nothing Then
            m_SwapChain.Dispose()
            m_SwapChain = Nothing
        End If

    End Sub

    Public Overrides Function GetRenderTarget() As GraphicsEngine.GraphicsRenderTarget

        ' After every resize this is a new object, and the one handed out earlier has been
        ' disposed by the rebuild.
        Return m_RenderTarget

    End Function

    Public Overrides Sub Present()
        m_SwapChain.Present(0, PresentFlags.None)

        If m_PendingSize <> GraphicsEngine.GraphicsSize.Empty Then
            m_Size = m_PendingSize
            m_PendingSize = GraphicsEngine.GraphicsSize.Empty
            ' Calls MyBase.OnSizeChanged, not the override, because the override would record the
            ' client size as pending again and force a rebuild on every following frame.
            CreateSwapChain()

            MyBase.OnSizeChanged()
        End If
    End Sub

    Protected Overrides Sub OnSizeChanged()
        m_PendingSize = MyBase.m_Window.ClientSize

        MyBase.OnSizeChanged()
    End Sub

End Class
