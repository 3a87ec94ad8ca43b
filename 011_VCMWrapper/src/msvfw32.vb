Imports System.Runtime.InteropServices

''' <summary>
''' Video for Windows compressor functions and structures from msvfw32.dll.
''' </summary>
Public Class msvfw32

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure ICINFOR
        Public dwSize As Int32
        Public fccType As Int32
        Public fccHandler As Int32
        Public dwFlags As Int32
        Public dwVersion As Int32
        Public dwVersionICM As Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> Public szName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public szDescription As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public szDriver As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure BITMAPINFOHEADER
        Public biSize As Int32
        Public biWidth As Int32
        Public biHeight As Int32
        Public biPlanes As Int16
        Public biBitCount As Int16
        Public biCompression As Int32
        Public biSizeImage As Int32
        Public biXPelsPerMeter As Int32
        Public biYPelsPerMeter As Int32
        Public biClrUsed As Int32
        Public biClrImportant As Int32
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure BITMAPINFO
        Public bmiHeader As BITMAPINFOHEADER
    End Structure

    <DllImport("msvfw32.dll")>
    Public Shared Function ICInfo(ByVal fccType As Int32, ByVal fccHandler As Int32, ByRef lpicinfo As ICINFOR) As Int32
    End Function

    <DllImport("msvfw32.dll")>
    Public Shared Function ICOpen(ByVal fccType As Int32, ByVal fccHandler As Int32, ByVal wMode As Int32) As IntPtr
    End Function

    <DllImport("msvfw32.dll")>
    Public Shared Function ICClose(ByVal hic As IntPtr) As Int32
    End Function

    <DllImport("msvfw32.dll")>
    Public Shared Function ICSendMessage(ByVal hic As IntPtr, ByVal wMsg As Int32, ByVal dw1 As IntPtr, ByVal dw2 As IntPtr) As Int32
    End Function

    <DllImport("msvfw32.dll", EntryPoint:="ICSendMessage")>
    Public Shared Function ICSendMessage1(ByVal hic As IntPtr, ByVal wMsg As Int32, ByRef dw1 As ICINFOR, ByVal dw2 As IntPtr) As Int32
    End Function

    <DllImport("msvfw32.dll", EntryPoint:="ICSendMessage")>
    Public Shared Function ICSendMessage2(ByVal hic As IntPtr, ByVal wMsg As Int32, ByRef dw1 As UInt32, ByVal dw2 As IntPtr) As Int32
    End Function

    <DllImport("msvfw32.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ICCompress(ByVal hic As IntPtr, ByVal dwFlags As Int32, ByVal lpbiOutput As IntPtr, ByVal lpData As IntPtr,
                                      ByVal lpbiInput As IntPtr, ByVal lpBits As IntPtr, ByVal lpckid As IntPtr, ByRef lpdwFlags As UInt32,
                                      ByVal lFrameNum As Int32, ByVal dwFrameSize As Int32, ByVal dwQuality As Int32,
                                      ByRef lpbiPrev As BITMAPINFOHEADER, ByVal lpPrev As IntPtr) As Int32
    End Function
End Class
