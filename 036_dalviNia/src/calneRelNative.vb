''' <summary>
''' Declares one native pixel-format conversion entry point and a pointer-offset helper that does
''' its arithmetic in 64-bit or 32-bit integers, depending on the process's pointer size.
''' </summary>
Friend Class calneRelNative

    Public Declare Function ippiBGRToCbYCr422_8u_AC4C2R Lib "calneRelNative.dll" (pSrc As IntPtr, srcStep As Integer, pDst As IntPtr, dstStep As Integer, roiSize As Size) As Integer

    Shared Function IsX64() As Boolean

        If System.IntPtr.Size = 8 Then
            Return True
        End If
        Return False

    End Function

    Public Shared Function PtrOffset(p As IntPtr, offset As Integer) As IntPtr
        If IsX64() Then
            ' For example, p = &H1000 with offset 16 gives &H1010.
            Return New System.IntPtr(p.ToInt64() + offset)
        Else
            Return New System.IntPtr(p.ToInt32() + offset)
        End If

    End Function

End Class
