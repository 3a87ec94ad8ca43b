Public Class Kernel32
    Public Enum FileMapProtection As UInteger
        PageReadWrite = &H4
    End Enum

    Public Enum FileMapAccess As UInteger
        FileMapAllAccess = &HF001F
    End Enum

    ''' <summary>
    ''' Copies len bytes from src to dest, through a small buffer so that a whole frame needs no
    ''' array of its own. The two blocks must not overlap.
    ''' </summary>
    Public Shared Sub CopyMemory(ByVal dest As IntPtr, ByVal src As IntPtr, ByVal len As UInteger)
        Dim data(CInt(Math.Min(len, 81920UI)) - 1) As Byte
        Dim done As Long = 0
        While done < len
            Dim n As Integer = CInt(Math.Min(len - done, data.Length))
            Marshal.Copy(New IntPtr(src.ToInt64 + done), data, 0, n)
            Marshal.Copy(data, 0, New IntPtr(dest.ToInt64 + done), n)
            done += n
        End While
    End Sub

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Public Shared Function CreateFileMapping(ByVal hFile As IntPtr, ByVal lpAttributes As IntPtr, ByVal flProtect As FileMapProtection, ByVal dwMaximumSizeHigh As UInteger, ByVal dwMaximumSizeLow As UInteger, ByVal lpName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function MapViewOfFile(ByVal hFileMappingObject As IntPtr, ByVal dwDesiredAccess As FileMapAccess, ByVal dwFileOffsetHigh As UInteger, ByVal dwFileOffsetLow As UInteger, ByVal dwNumberOfBytesToMap As UIntPtr) As IntPtr
    End Function
End Class
