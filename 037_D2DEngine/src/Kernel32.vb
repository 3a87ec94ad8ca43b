Imports System.Runtime.InteropServices

''' <summary>
''' Memory helpers named after their kernel32 counterparts, written in managed code.
''' </summary>
Friend Class Kernel32

    ''' <summary>
    ''' Copies length bytes from src to dst. The two blocks must not overlap.
    ''' </summary>
    Public Shared Sub CopyMemory(ByVal dst As IntPtr, ByVal src As IntPtr, ByVal length As UInteger)
        Dim b(CInt(length) - 1) As Byte
        Marshal.Copy(src, b, 0, b.Length)
        Marshal.Copy(b, 0, dst, b.Length)
    End Sub

End Class
