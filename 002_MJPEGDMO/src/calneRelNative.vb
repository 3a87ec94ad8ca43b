' Declares native entry points for YUY2 and UYVY frame conversion and MJPEG header fixing, each
' taking input and output pointers and a length, plus pointer arithmetic that works in 32- and
' 64-bit processes.
Imports System.Runtime.InteropServices
Imports System.Runtime.ConstrainedExecution
Class calneRelNative
    'calneRel - MJPEG related functions
    <DllImport("calneRelNative.dll")> _
    Public Shared Sub YUY2Full(input As IntPtr, output As IntPtr, len As Integer)
    End Sub

    <DllImport("calneRelNative.dll")> _
    Public Shared Sub UYVYtoYUY2Full(input As IntPtr, output As IntPtr, len As Integer)
    End Sub

    <DllImport("calneRelNative.dll")> _
    Public Shared Sub FixMJPEGHeaders(input As IntPtr, output As IntPtr, len As Integer)
    End Sub

    Public Shared Function IsX64() As Boolean
        If IntPtr.Size = 8 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Adds a byte offset at the process's pointer width, e.g. 0x1000 plus 16 gives 0x1010; on
    ''' 64-bit it goes through ToInt64 so high addresses do not overflow.
    ''' </summary>
    Public Shared Function PtrOffset(p As IntPtr, offset As Integer) As IntPtr
        If calneRelNative.IsX64 Then
            Return New IntPtr(p.ToInt64() + offset)
        Else
            Return New IntPtr(p.ToInt32() + offset)
        End If
    End Function
End Class
