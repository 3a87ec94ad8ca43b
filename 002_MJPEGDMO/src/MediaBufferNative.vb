Imports System.Runtime.InteropServices
Imports DirectShowLib.DMO

''' <summary>
''' Calls IMediaBuffer on a raw interface pointer, as the output buffers arrive in ProcessOutput.
''' </summary>
Class MediaBufferNative
    Public Shared Function GetBufferAndLength(ByVal pBuffer As IntPtr, ByRef pData As IntPtr, ByRef nLen As Integer) As Integer
        ' GetObjectForIUnknown wraps the raw pointer in a runtime callable wrapper; the Finally
        ' releases it at once, so the wrapper holds no reference until garbage collection.
        Dim b As IMediaBuffer = CType(Marshal.GetObjectForIUnknown(pBuffer), IMediaBuffer)
        Try
            ' Passes the buffer's HRESULT straight back; pData and nLen are filled by the buffer
            ' itself.
            Return b.GetBufferAndLength(pData, nLen)
        Finally
            Marshal.ReleaseComObject(b)
        End Try
    End Function

    Public Shared Function SetLength(ByVal pBuffer As IntPtr, ByVal nLen As Integer) As Integer
        Dim b As IMediaBuffer = CType(Marshal.GetObjectForIUnknown(pBuffer), IMediaBuffer)
        Try
            ' nLen is the count of valid bytes the buffer should report, set after writing into
            ' the memory that GetBufferAndLength returned.
            Return b.SetLength(nLen)
        Finally
            Marshal.ReleaseComObject(b)
        End Try
    End Function
End Class
