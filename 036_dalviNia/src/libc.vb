' Imports memcpy and memset from the C library for copying and filling raw unmanaged memory, with
' n as a pointer-sized byte count.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Public Class LIBC
    
    <DllImport("libc", EntryPoint:="memcpy")> _
    Public Shared Function memcpy(ByVal dst As IntPtr, ByVal src As IntPtr, ByVal n As IntPtr) As IntPtr
    End Function
    
    <DllImport("libc", EntryPoint:="memset")> _
    Public Shared Function memset(ByVal dst As IntPtr, ByVal c As Integer, ByVal n As IntPtr) As IntPtr
    End Function
    
End Class
