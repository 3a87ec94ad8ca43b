Imports System.Runtime.InteropServices

Public Class Kernel32
    ''' <summary>
    ''' Page protection values for the flProtect argument of CreateFileMapping.
    ''' </summary>
    Public Enum FileMapProtection As UInteger
        PageReadOnly = &H2
        PageReadWrite = &H4
    End Enum

    ''' <summary>
    ''' Access rights for OpenFileMapping and MapViewOfFile; FileMapAllAccess is what
    ''' SharedMemoryPool passes to both.
    ''' </summary>
    Public Enum FileMapAccess As UInteger
        FileMapWrite = &H2
        FileMapRead = &H4
        FileMapAllAccess = &HF001F
    End Enum

    ''' <summary>
    ''' Copies len bytes from src to dest.
    ''' </summary>
    Public Shared Sub CopyMemory(ByVal dest As IntPtr, ByVal src As IntPtr, ByVal len As UInteger)
        ' The bytes are staged in a managed array, so overlapping ranges still receive the
        ' source's original bytes; len 0 copies nothing, and a len above Int32.MaxValue makes CInt
        ' throw OverflowException.
        Dim data(CInt(len) - 1) As Byte
        Marshal.Copy(src, data, 0, CInt(len))
        Marshal.Copy(data, 0, dest, CInt(len))
    End Sub

    ''' <summary>
    ''' Passing New IntPtr(-1) as hFile, as SharedMemoryPool does, backs the mapping with the paging
    ''' file; failure returns IntPtr.Zero, and SetLastError lets Marshal.GetLastWin32Error read the
    ''' code.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Public Shared Function CreateFileMapping(ByVal hFile As IntPtr, ByVal lpAttributes As IntPtr, ByVal flProtect As FileMapProtection, ByVal dwMaximumSizeHigh As UInteger, ByVal dwMaximumSizeLow As UInteger, ByVal lpName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Public Shared Function OpenFileMapping(ByVal dwDesiredAccess As FileMapAccess, ByVal bInheritHandle As Boolean, ByVal lpName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Returns IntPtr.Zero on failure; a dwNumberOfBytesToMap of zero maps the whole mapping.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function MapViewOfFile(ByVal hFileMappingObject As IntPtr, ByVal dwDesiredAccess As FileMapAccess, ByVal dwFileOffsetHigh As UInteger, ByVal dwFileOffsetLow As UInteger, ByVal dwNumberOfBytesToMap As UIntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function UnmapViewOfFile(ByVal lpBaseAddress As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function
End Class
