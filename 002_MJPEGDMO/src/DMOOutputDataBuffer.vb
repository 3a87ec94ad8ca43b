' Mirrors the native DMO output buffer record: one buffer pointer with its status flags, timestamp
' and duration.
Imports System.Runtime.InteropServices
Imports DirectShowLib
Imports DirectShowLib.DMO

<StructLayout(LayoutKind.Sequential, Pack:=8)> _
Public Structure DMOOutputDataBuffer
    Public pBuffer As IntPtr
    Public dwStatus As DMOOutputDataBufferFlags
    Public rtTimestamp As Long
    Public rtTimelength As Long
End Structure
