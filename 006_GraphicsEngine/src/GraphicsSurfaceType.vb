''' <summary>
''' Combinable surface flags: each member is a separate power of two, and None is zero.
''' </summary>
<Flags()>
Public Enum GraphicsSurfaceType
    None = 0
    RenderTarget = 1
    Read = 2
    Write = 4
    SwapChain = 8
    Texture = 16
    Staging = 32
    Direct2D = 64
    Dynamic = 128
    ShaderResource = 256
    ShaderResourceDynamic = 512
    DX11Read = 1024
    DX11Write = 2048
End Enum
