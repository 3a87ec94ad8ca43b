Imports System.Runtime.InteropServices

Class User32
    Public Enum HookType As Integer
        WH_SHELL = 10
    End Enum

    Public Delegate Function HookProc(ByVal code As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer

    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function SetWindowsHookExW(ByVal idHook As HookType, ByVal lpfn As HookProc, ByVal hMod As IntPtr, ByVal dwThreadId As UInteger) As IntPtr
    End Function

    <DllImport("kernel32.dll")>
    Public Shared Function GetCurrentThreadId() As UInteger
    End Function
End Class
