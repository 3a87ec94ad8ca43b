' Four Singles laid out sequentially in r, g, b, a order for Direct2D; FromColorF copies each
' channel from a ColorF.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports GraphicsEngine

<StructLayout(LayoutKind.Sequential)> _
Public Structure D2D1_COLOR_F
    Public r, g, b, a As Single

    Public Shared Function FromColorF(ByVal c As ColorF) As D2D1_COLOR_F
        Return New D2D1_COLOR_F() With {.r = c.R, .g = c.G, .b = c.B, .a = c.A}
    End Function
End Structure
