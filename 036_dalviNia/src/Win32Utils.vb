''' <summary>
''' Converts BGRX to UYVY with libvmx (loaded from x64 by HAL.LoadLibraries), as OSXUtils does.
''' </summary>
Public Class Win32Utils
    Inherits DesktopUtils

    Public Overrides ReadOnly Property DestBytesPerPixel As Integer
        Get
            Return 2
        End Get
    End Property

    Public Overrides Function CopyRGBA(src As IntPtr, prevSrc As IntPtr, srcStride As Integer, dst As IntPtr, dstStride As Integer, sz As Size) As Boolean
        Return libvmx.VMX_BGRXToUYVYConditional(src, prevSrc, srcStride, dst, dstStride, sz) > 0
    End Function

    Public Overrides Sub ClearRGBA(src As IntPtr, srcStride As Integer, sz As Size)
        Kernel32.ZeroMemory(src, srcStride * sz.Height)
    End Sub

    ''' <summary>
    ''' UYVY black: chroma 128 and luma 16, row by row at dstStride.
    ''' </summary>
    Public Overrides Sub ClearDest(dst As IntPtr, dstStride As Integer, sz As Size)
        Dim row(sz.Width * 2 - 1) As Byte
        For i As Integer = 0 To row.Length - 1 Step 2
            row(i) = 128
            row(i + 1) = 16
        Next
        For i As Integer = 0 To sz.Height - 1
            Runtime.InteropServices.Marshal.Copy(row, 0, New IntPtr(dst.ToInt64 + dstStride * i), row.Length)
        Next
    End Sub

    Public Overrides ReadOnly Property PixelAlign As Integer
        Get
            Return 16
        End Get
    End Property

End Class

Public Class libvmx

    ''' <summary>
    ''' Converts the BGRX source to UYVY where it differs from prev. Returns a positive value when any
    ''' pixel changed.
    ''' </summary>
    <Runtime.InteropServices.DllImport("libvmx")>
    Public Shared Function VMX_BGRXToUYVYConditional(src As IntPtr, prev As IntPtr, srcStride As Integer, dst As IntPtr, dstStride As Integer, sz As Size) As Integer
    End Function

End Class
