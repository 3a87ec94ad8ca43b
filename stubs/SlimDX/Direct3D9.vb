' Stand-in for SlimDX.Direct3D9 (no registry serves SlimDX): creating Direct3DEx fails as on a machine without a Direct3D 9Ex driver.
Namespace SlimDX.Direct3D9

    ''' <summary>
    ''' Each enum in this stub holds only a few of the members SlimDX defines.
    ''' </summary>
    Public Enum Format
        A8R8G8B8 = 21
    End Enum

    Public Enum DeviceType
        Hardware = 1
    End Enum

    <Flags()> Public Enum CreateFlags
        HardwareVertexProcessing = &H40
        Multithreaded = &H4
    End Enum

    Public Enum SwapEffect
        Discard = 1
    End Enum

    <Flags()> Public Enum PresentInterval
        [Default] = 0
        Immediate = &H80000000
    End Enum

    <Flags()> Public Enum Present
        None = 0
    End Enum

    <Flags()> Public Enum Usage
        RenderTarget = 1
    End Enum

    Public Enum Pool
        [Default] = 0
    End Enum

    Public Enum TextureFilter
        Linear = 2
    End Enum

    Public Class PresentParameters
        Public Property BackBufferWidth As Integer
        Public Property BackBufferHeight As Integer
        Public Property BackBufferFormat As Format
        Public Property BackBufferCount As Integer
        Public Property SwapEffect As SwapEffect
        Public Property DeviceWindowHandle As IntPtr
        Public Property Windowed As Boolean
        Public Property PresentationInterval As PresentInterval
    End Class

    Public Class Direct3DEx
        Inherits ComObject
        Public Sub New()
            Throw New SlimDXException("D3DERR_NOTAVAILABLE: Direct3D 9Ex is not available.")
        End Sub
    End Class

    Public Class Surface
        Inherits ComObject
    End Class

    ''' <summary>
    ''' Every member of Device, DeviceEx, Texture and SwapChain throws in this stub, whereas SlimDX
    ''' would call into the native Direct3D 9 device.
    ''' </summary>
    Public Class Device
        Inherits ComObject
        Public Function GetBackBuffer(ByVal swapChain As Integer, ByVal backBuffer As Integer) As Surface
            Throw NoDevice()
        End Function
        Public Function StretchRectangle(ByVal source As Surface, ByVal destination As Surface, ByVal filter As TextureFilter) As Result
            Throw NoDevice()
        End Function
        Public Function Present() As Result
            Throw NoDevice()
        End Function
    End Class

    Public Class DeviceEx
        Inherits Device
        Public Sub New(ByVal direct3D As Direct3DEx, ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal controlHandle As IntPtr, ByVal createFlags As CreateFlags, ByVal presentParameters As PresentParameters)
            Throw NoDevice()
        End Sub
    End Class

    Public Class Texture
        Inherits ComObject
        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal levelCount As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool, ByRef sharedHandle As IntPtr)
            Throw NoDevice()
        End Sub
        Public Function GetSurfaceLevel(ByVal level As Integer) As Surface
            Throw NoDevice()
        End Function
    End Class

    Public Class SwapChain
        Inherits ComObject
        Public Sub New(ByVal device As Device, ByVal presentParameters As PresentParameters)
            Throw NoDevice()
        End Sub
        Public Function GetBackBuffer(ByVal index As Integer) As Surface
            Throw NoDevice()
        End Function
        Public Function Present(ByVal flags As Present) As Result
            Throw NoDevice()
        End Function
    End Class

End Namespace
