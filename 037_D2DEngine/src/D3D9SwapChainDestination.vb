' Presents Direct3D 11 render targets in a window through an additional Direct3D 9Ex swap chain.
' The D3D9 device is created with a 16x16 back buffer and no window, and frames go instead to a
' swap chain bound to the window. On each FrameRendered the render target is copied into a texture
' shared by both devices, which D3D9 stretches into the swap chain's back buffer and presents.
' Resizes arrive through the window event and take effect on the next frame.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports SlimDX.Direct3D9

Public Class D3D9SwapChainDestination
    Inherits GraphicsEngine.GraphicsDestination

    Private WithEvents m_Window As HwndWindow
    Private m_D3D As SlimDX.Direct3D9.Direct3DEx
    Private m_Device9 As SlimDX.Direct3D9.DeviceEx
    Private m_SwapChain As SwapChain
    Private m_PendingSize As GraphicsEngine.GraphicsSize
    Private ReadOnly m_SizeLock As New Object()
    Private m_Texture As Texture
    Private m_Surface As Surface
    Private m_TextureHandle As IntPtr
    Private m_Context As GraphicsEngine.GraphicsContext
    Private m_SharedTexture As GraphicsEngine.GraphicsSurface

    Public Sub New(dev As GraphicsEngine.GraphicsDevice, w As GraphicsEngine.GraphicsWindow, fps As GraphicsEngine.GraphicsRational)
        MyBase.New(dev)

        m_Context = dev.GetContext()


        m_Window = w

        m_D3D = New SlimDX.Direct3D9.Direct3DEx()


        Dim parms As New SlimDX.Direct3D9.PresentParameters() With _
        {.BackBufferWidth = 16, _
         .BackBufferHeight = 16, _
         .BackBufferFormat = Format.A8R8G8B8, _
         .BackBufferCount = 1, _
         .Windowed = True, _
         .SwapEffect = SwapEffect.Discard}

        m_Device9 = New SlimDX.Direct3D9.DeviceEx(m_D3D, 0, DeviceType.Hardware, IntPtr.Zero, CreateFlags.HardwareVertexProcessing Or CreateFlags.Multithreaded, parms)

        CreateSwapChain(m_Window.ClientSize)

    End Sub

    Private Sub CreateSwapChain(sz As GraphicsEngine.GraphicsSize)

        If m_SwapChain IsNot Nothing Then m_SwapChain.Dispose()

        'create the swapchain
        Dim y As New SlimDX.Direct3D9.PresentParameters()
        y.BackBufferCount = 1
        y.BackBufferFormat = Format.A8R8G8B8
        y.BackBufferWidth = sz.Width
        y.BackBufferHeight = sz.Height
        y.Windowed = True
        y.DeviceWindowHandle = m_Window.Handle

        m_SwapChain = New SwapChain(m_Device9, y)

    End Sub

    Private Sub m_Window_ClientSizeChanged(sender As Object, e As EventArgs) Handles m_Window.ClientSizeChanged

        SyncLock m_SizeLock
            ' Only records the size under m_SizeLock; the swap chain is rebuilt later, on the
            ' thread that calls FrameRendered.
            m_PendingSize = m_Window.ClientSize
        End SyncLock

    End Sub

    Public ReadOnly Property Window As GraphicsEngine.GraphicsWindow
        Get
            Return m_Window
        End Get
    End Property

    Public Overrides Sub FrameRendered(rt As GraphicsEngine.GraphicsRenderTarget)

        Dim sz As GraphicsEngine.GraphicsSize
        SyncLock m_SizeLock
            ' Reads and clears the pending size in one locked step, so a resize that arrives
            ' mid-frame is kept for the next frame rather than lost.
            sz = m_PendingSize
            m_PendingSize = GraphicsEngine.GraphicsSize.Empty
        End SyncLock
        If sz <> GraphicsEngine.GraphicsSize.Empty Then
            CreateSwapChain(sz)
        End If

        If m_Texture Is Nothing Then

            ' m_TextureHandle is still zero here, so D3D9Ex creates a new shared texture and
            ' writes its handle into the field for OpenShared below. The texture keeps the size of
            ' the first render target, and later frames are scaled by StretchRectangle.
            m_Texture = New SlimDX.Direct3D9.Texture(m_Device9, rt.Surface.Size.Width, rt.Surface.Size.Height, 1, SlimDX.Direct3D9.Usage.RenderTarget, Format.A8R8G8B8, SlimDX.Direct3D9.Pool.Default, m_TextureHandle)


            m_Surface = m_Texture.GetSurfaceLevel(0)

            Dim dev As D3D11Device = m_Device
            m_SharedTexture = dev.OpenShared(m_TextureHandle)
        End If

        m_Context.CopySurface(rt.Surface, m_SharedTexture)
        ' Flushing submits the D3D11 copy before D3D9 reads the shared texture.
        m_Context.Flush()

        Using bb As SlimDX.Direct3D9.Surface = m_SwapChain.GetBackBuffer(0)
            m_Device9.StretchRectangle(m_Surface, bb, TextureFilter.Linear)
        End Using

        m_SwapChain.Present(Present.None)

    End Sub

    Protected Overrides Sub DisposeInternal()

        ' Setting the WithEvents field to Nothing also detaches the ClientSizeChanged handler.
        m_Window = Nothing

        ' Device-owned objects are released before the D3D9 device, and the device before the
        ' Direct3DEx object that created it.
        If m_SwapChain IsNot Nothing Then
            m_SwapChain.Dispose()

        End If

        If m_SharedTexture IsNot Nothing Then

            m_SharedTexture.Dispose()

        End If

        If m_Surface IsNot Nothing Then
            m_Surface.Dispose()

        End If

        If m_Texture IsNot Nothing Then
            m_Texture.Dispose()

        End If

        If m_Device9 IsNot Nothing Then
            m_Device9.Dispose()

        End If

        If m_D3D IsNot Nothing Then
            m_D3D.Dispose()

        End If

        MyBase.DisposeInternal()

    End Sub

End Class
