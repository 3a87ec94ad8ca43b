<StructLayout(LayoutKind.Sequential)>
Public Structure RECT
    Public left As Int32
    Public top As Int32
    Public right As Int32
    Public bottom As Int32
End Structure

Public Class User32

    Public Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean
    Public Delegate Function MonitorEnumProc(hMonitor As IntPtr, hdcMonitor As IntPtr, ByRef lprcMonitor As RECT, dwData As IntPtr) As Boolean

    <StructLayout(LayoutKind.Sequential)>
    Public Structure MONITORINFO
        Public cbSize As Int32
        Public rcMonitor As RECT
        Public rcWork As RECT
        Public dwFlags As Int32
    End Structure

    <DllImport("user32.dll")>
    Public Shared Function GetDC(hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Shared Function ReleaseDC(hWnd As IntPtr, hDC As IntPtr) As Int32
    End Function

    <DllImport("user32.dll")>
    Public Shared Function SetProcessDPIAware() As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function EnumWindows(lpEnumFunc As EnumWindowsProc, lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function GetWindowTextLength(hWnd As IntPtr) As Int32
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function GetWindowText(hWnd As IntPtr, lpString As System.Text.StringBuilder, nMaxCount As Int32) As Int32
    End Function

    <DllImport("user32.dll")>
    Public Shared Function EnumDisplayMonitors(hdc As IntPtr, lprcClip As IntPtr, lpfnEnum As MonitorEnumProc, dwData As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function GetMonitorInfo(hMonitor As IntPtr, ByRef lpmi As MONITORINFO) As Boolean
    End Function

End Class

Public Class Kernel32

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function SetDllDirectory(lpPathName As String) As Boolean
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function LoadLibrary(lpFileName As String) As IntPtr
    End Function

    Public Shared Sub CopyMemory(destination As IntPtr, source As IntPtr, length As Integer)
        Dim b(length - 1) As Byte
        Marshal.Copy(source, b, 0, length)
        Marshal.Copy(b, 0, destination, length)
    End Sub

    Public Shared Sub ZeroMemory(destination As IntPtr, length As Integer)
        Marshal.Copy(New Byte(length - 1) {}, 0, destination, length)
    End Sub

End Class

''' <summary>
''' Maps physical pixel coordinates (DXGI outputs, DWM frame bounds) to the coordinates this
''' process works in. After SetProcessDPIAware both are the same and rectangles pass unchanged.
''' </summary>
Public Class Win32ScaleHelper

    Private Const VERTRES As Int32 = 10
    Private Const DESKTOPVERTRES As Int32 = 117

    <DllImport("gdi32.dll")>
    Private Shared Function GetDeviceCaps(hdc As IntPtr, nIndex As Int32) As Int32
    End Function

    Public Shared Function Scale(r As Rectangle) As Rectangle
        Dim dc As IntPtr = User32.GetDC(IntPtr.Zero)
        Dim logical, physical As Int32
        Try
            logical = GetDeviceCaps(dc, VERTRES)
            physical = GetDeviceCaps(dc, DESKTOPVERTRES)
        Finally
            User32.ReleaseDC(IntPtr.Zero, dc)
        End Try
        If logical <= 0 OrElse physical <= 0 OrElse logical = physical Then Return r
        Dim f As Double = logical / physical
        Return New Rectangle(CInt(r.X * f), CInt(r.Y * f), CInt(r.Width * f), CInt(r.Height * f))
    End Function

End Class
