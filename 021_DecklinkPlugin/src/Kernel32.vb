Imports System.Runtime.InteropServices

Friend Class Kernel32

    ''' <summary>
    ''' Copies length bytes from src to dest, in managed code.
    ''' </summary>
    Public Shared Sub CopyMemory(ByVal dest As IntPtr, ByVal src As IntPtr, ByVal length As UInteger)
        Dim b(CInt(length) - 1) As Byte
        Marshal.Copy(src, b, 0, b.Length)
        Marshal.Copy(b, 0, dest, b.Length)
    End Sub
End Class
