' Sequential six-Single Direct2D 3x2 matrix; Identity sets _11 and _22 to 1 and leaves the rest
' zero.
Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential)> _
Public Structure D2D1_MATRIX_3X2_F
    Public _11, _12, _21, _22, _31, _32 As Single

    Public Shared Function Identity() As D2D1_MATRIX_3X2_F
        Dim n As New D2D1_MATRIX_3X2_F
        n._11 = 1
        n._22 = 1
        Return n
    End Function
End Structure
