''' <summary>
''' Offsets a native pointer by a byte count, using 64-bit arithmetic when IntPtr is eight bytes and
''' 32-bit arithmetic otherwise.
''' </summary>
Class calneRelNative

    Public Shared Function IsX64() As Boolean
        Return (IntPtr.Size = 8)
    End Function

    Public Shared Function PtrOffset(ByVal p As IntPtr, ByVal offset As Integer) As IntPtr
        If IsX64() Then
            Return New IntPtr(p.ToInt64 + offset)
        Else
            Return New IntPtr(p.ToInt32 + offset)
        End If
    End Function
End Class
