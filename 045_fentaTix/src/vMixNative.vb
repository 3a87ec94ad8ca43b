''' <summary>
''' Adds a byte offset to a native pointer, using 64-bit arithmetic when IntPtr is eight bytes wide
''' and 32-bit arithmetic otherwise.
''' </summary>
Friend Class vMixNative
    Public Shared Function IsX64() As Boolean
        If IntPtr.Size = 8 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Shared Function PtrOffset(ByVal p As IntPtr, ByVal offset As Integer) As IntPtr
        If IsX64() Then
            Return New IntPtr(p.ToInt64() + offset)
        Else
            Return New IntPtr(p.ToInt32() + offset)
        End If
    End Function

End Class
