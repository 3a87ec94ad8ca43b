''' <summary>
''' Powers of two combine, e.g. Read Or Write is 6.
''' </summary>
<Flags()>
Public Enum GraphicsSurfaceType
    None = 0
    RenderTarget = 1
    Read = 2
    Write = 4
    SwapChain = 8
End Enum
