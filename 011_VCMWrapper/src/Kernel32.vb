Imports System.Runtime.InteropServices

Class Kernel32
    ''' <summary>
    ''' Copies count bytes from src to dest.
    ''' </summary>
    Public Shared Sub CopyMemory(ByVal dest As IntPtr, ByVal src As IntPtr, ByVal count As Integer)
        Dim data(count - 1) As Byte
        Marshal.Copy(src, data, 0, count)
        Marshal.Copy(data, 0, dest, count)
    End Sub
End Class
