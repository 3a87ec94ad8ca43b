Imports System.Runtime.InteropServices

''' <summary>
''' The kernel32 functions that the node pipe's shared memory, the frame XML and CpuID use. The two
''' memory helpers are managed code.
''' </summary>
Public Class Kernel32

    <Flags>
    Public Enum FileMapProtection As UInteger
        PageReadWrite = &H4
    End Enum

    <Flags>
    Public Enum FileMapAccess As UInteger
        FileMapAllAccess = &HF001F
    End Enum

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Public Shared Function CreateFileMapping(hFile As IntPtr, lpFileMappingAttributes As IntPtr, flProtect As FileMapProtection,
                                             dwMaximumSizeHigh As UInteger, dwMaximumSizeLow As UInteger, lpName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Public Shared Function OpenFileMapping(dwDesiredAccess As UInteger, bInheritHandle As Boolean, lpName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function MapViewOfFile(hFileMappingObject As IntPtr, dwDesiredAccess As FileMapAccess, dwFileOffsetHigh As UInteger,
                                         dwFileOffsetLow As UInteger, dwNumberOfBytesToMap As UIntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function UnmapViewOfFile(lpBaseAddress As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Public Shared Function IsProcessorFeaturePresent(ProcessorFeature As Integer) As Boolean
    End Function

    Public Shared Sub CopyMemory(destination As IntPtr, source As IntPtr, length As UInteger)
        Dim b(CInt(length) - 1) As Byte
        Marshal.Copy(source, b, 0, b.Length)
        Marshal.Copy(b, 0, destination, b.Length)
    End Sub

    Public Shared Sub ZeroMemory(destination As IntPtr, length As Integer)
        Marshal.Copy(New Byte(length - 1) {}, 0, destination, length)
    End Sub
End Class
