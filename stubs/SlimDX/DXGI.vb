' Stand-in for SlimDX.DXGI (no registry serves SlimDX): the members 037_D2DEngine uses; every DXGI object needs a Direct3D device, which is never created here.
Namespace SlimDX.DXGI

    ''' <summary>
    ''' Values are the native DXGI_FORMAT numbers.
    ''' </summary>
    Public Enum Format
        Unknown = 0
        R16G16B16A16_UNorm = 11
        R32G32B32_Float = 6
        R32G32_Float = 16
        R32_UInt = 42
        D16_UNorm = 55
        BC3_UNorm = 77
        B8G8R8A8_UNorm = 87
    End Enum

    <Flags()> Public Enum MapFlags
        Read = 1
        Write = 2
        Discard = 4
    End Enum

    <Flags()> Public Enum SwapChainFlags
        None = 0
    End Enum

    Public Enum SwapEffect
        Discard = 0
        Sequential = 1
    End Enum

    <Flags()> Public Enum Usage
        RenderTargetOutput = 32
    End Enum

    <Flags()> Public Enum PresentFlags
        None = 0
    End Enum

    Public Structure SampleDescription
        Public Count As Integer
        Public Quality As Integer
        Public Sub New(ByVal count As Integer, ByVal quality As Integer)
            Me.Count = count
            Me.Quality = quality
        End Sub
    End Structure

    Public Structure ModeDescription
        Public Width As Integer
        Public Height As Integer
        Public RefreshRate As Rational
        Public Format As Format
        Public Sub New(ByVal width As Integer, ByVal height As Integer, ByVal refreshRate As Rational, ByVal format As Format)
            Me.Width = width
            Me.Height = height
            Me.RefreshRate = refreshRate
            Me.Format = format
        End Sub
    End Structure

    Public Structure SwapChainDescription
        Public BufferCount As Integer
        Public Flags As SwapChainFlags
        Public IsWindowed As Boolean
        Public ModeDescription As ModeDescription
        Public OutputHandle As IntPtr
        Public SampleDescription As SampleDescription
        Public SwapEffect As SwapEffect
        Public Usage As Usage
    End Structure

    Public Structure AdapterDescription
        Public Description As String
    End Structure

    Public Class Factory
        Inherits ComObject
    End Class

    Public Class Adapter
        Inherits ComObject
        Public ReadOnly Property Description As AdapterDescription
            Get
                Throw NoDevice()
            End Get
        End Property
    End Class

    Public Class Device
        Inherits ComObject
        ''' <summary>
        ''' Throws for any argument, whereas SlimDX gets the DXGI device from a live Direct3D
        ''' device. The Adapter below is reachable only through it, so it never gives a description
        ''' here.
        ''' </summary>
        Public Sub New(ByVal device As ComObject)
            Throw NoDevice()
        End Sub
        Public ReadOnly Property Adapter As Adapter
            Get
                Throw NoDevice()
            End Get
        End Property
    End Class

    Public Class Resource
        Inherits ComObject
        Public Sub New(ByVal resource As ComObject)
            Throw NoDevice()
        End Sub
        Public ReadOnly Property SharedHandle As IntPtr
            Get
                Throw NoDevice()
            End Get
        End Property
    End Class

    Public Class Surface
        Inherits ComObject
        Public Function Map(ByVal flags As MapFlags) As DataRectangle
            Throw NoDevice()
        End Function
        Public Function Unmap() As Result
            Throw NoDevice()
        End Function
    End Class

    Public Class SwapChain
        Inherits ComObject
        ''' <summary>
        ''' Throws before using its arguments, whereas SlimDX creates a swap chain for the window in
        ''' OutputHandle. Present therefore never runs.
        ''' </summary>
        Public Sub New(ByVal factory As Factory, ByVal device As ComObject, ByVal description As SwapChainDescription)
            Throw NoDevice()
        End Sub
        Public Function Present(ByVal syncInterval As Integer, ByVal flags As PresentFlags) As Result
            Throw NoDevice()
        End Function
    End Class

End Namespace
