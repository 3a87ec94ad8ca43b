' Declares the DWM window attribute query in two forms, one filling a RECT and one a UInt32, and
' uses the UInt32 form to tell whether a window is cloaked.
Imports System.Runtime.InteropServices
Public Class DWMAPI

    Public Const DWMWA_EXTENDED_FRAME_BOUNDS As UInt32 = 9
    Public Const DWMWA_CLOAKED As UInt32 = 14

    <DllImport("dwmapi.dll")>
    Public Shared Function DwmGetWindowAttribute(handle As IntPtr, dwAttribute As UInt32, ByRef pvAttribute As RECT, cbAttribute As UInt32) As Int32
    End Function

    <DllImport("dwmapi.dll", EntryPoint:="DwmGetWindowAttribute")>
    Public Shared Function DwmGetWindowAttributeUInt32(handle As IntPtr, dwAttribute As UInt32, ByRef pvAttribute As UInt32, cbAttribute As UInt32) As Int32
    End Function

    Public Shared Function IsCloaked(handle As IntPtr) As Boolean
        Dim ret As Int32
        Dim cloaked As UInt32 = 0
        ret = DwmGetWindowAttributeUInt32(handle, DWMWA_CLOAKED, cloaked, 4)
        ' Only a zero result with a cloak value of 1 or 2 counts as cloaked; a failed query or any
        ' other value returns False.
        If ret = 0 AndAlso (cloaked = 1 Or cloaked = 2) Then
            Return True
        End If
        Return False
    End Function

End Class
