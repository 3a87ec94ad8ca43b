' Shows composed frames in a window using a Direct3D 9Ex device. The constructor registers a
' D3D9SharedSurfaceDestination with the instance and starts a background thread. That thread pulls
' finished frames, stretches each one into the device's back buffer, presents it and returns the
' frame to the destination's pool. Disposal unregisters the destination and stops the thread
' before base disposal.
Imports SlimDX.Direct3D9
Imports SlimDX

Public Class D3D9Preview
    Inherits GraphicsEngine.GraphicsBase

    Private m_Instance As GraphicsEngine.GraphicsInstance
    Private m_Window As HwndWindow
    Private m_D9 As SlimDX.Direct3D9.Direct3DEx
    Private m_Dev9 As SlimDX.Direct3D9.Device
    Private m_Destination As D3D9SharedSurfaceDestination
    Private m_Thread As Threading.Thread
    Private m_ThreadExit As Boolean

    Public Sub New(i As GraphicsEngine.GraphicsInstance, win As HwndWindow)


        m_Instance = i
        m_Window = win

        Dim y As New SlimDX.Direct3D9.PresentParameters()

        y.BackBufferCount = 1
        ' The back buffer is fixed at the window's client size at construction; StretchRectangle
        ' scales each frame to fit it.
        y.BackBufferWidth = win.ClientSize.Width
        y.BackBufferHeight = win.ClientSize.Height
        y.DeviceWindowHandle = win.Handle
        y.PresentationInterval = Direct3D9.PresentInterval.Immediate
        y.SwapEffect = Direct3D9.SwapEffect.Discard
        y.Windowed = True

        m_D9 = New Direct3D9.Direct3DEx()
        AddDisp(m_D9)

        m_Dev9 = New Direct3D9.DeviceEx(m_D9, 0, Direct3D9.DeviceType.Hardware, win.Handle, Direct3D9.CreateFlags.HardwareVertexProcessing Or Direct3D9.CreateFlags.Multithreaded, y)

        AddDisp(m_Dev9)

        m_Destination = New D3D9SharedSurfaceDestination(1, m_Instance.Composition, m_Dev9, False, D3D9SharedSurfaceDestination.DEFAULT_SURFACE_COUNT)
        AddDisp(m_Destination)

        m_Instance.AddDestination(m_Destination)

        m_Thread = New Threading.Thread(AddressOf _Thread)
        m_Thread.IsBackground = True
        m_Thread.Start()

    End Sub

    Private Sub _Thread()

        While Not m_ThreadExit

            Dim surface As D3D9SharedSurface = m_Destination.GetNextFrame()

            If surface IsNot Nothing Then
                Using bb As SlimDX.Direct3D9.Surface = m_Dev9.GetBackBuffer(0, 0)
                    m_Dev9.StretchRectangle(surface.Surface9, bb, TextureFilter.Linear)
                End Using

                m_Dev9.Present()

                m_Destination.ReturnFrame(surface)
            Else
                ' When no frame is ready, the thread waits 10 ms before polling again instead of
                ' spinning.
                System.Threading.Thread.Sleep(10)
            End If

        End While

    End Sub

    Protected Overrides Sub DisposeInternal()

        ' Removing the destination first stops new frames from arriving, and joining the thread
        ' before MyBase.DisposeInternal ensures it no longer touches m_Dev9 or m_Destination when
        ' that runs.
        m_Instance.RemoveDestination(m_Destination)
        m_ThreadExit = True
        m_Thread.Join()

        MyBase.DisposeInternal()

    End Sub

End Class
