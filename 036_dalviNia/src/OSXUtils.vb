' Pixel helpers for the macOS path, whose destination format is UYVY at 2 bytes per pixel.
' CopyRGBA converts a BGRX frame with its previous frame through libvmx and returns True only for
' a positive result. ClearDest fills rows with black.
Imports System.Runtime.InteropServices

Public Class OSXUtils
    Inherits DesktopUtils

    Public Overrides Function CopyRGBA(src As IntPtr, srcPrev As IntPtr, srcStride As Integer, dst As IntPtr, dstStride As Integer, sz As Size) As Boolean
        If libvmx.VMX_BGRXToUYVYConditional(src, srcPrev, srcStride, dst, dstStride, sz) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides ReadOnly Property DestBytesPerPixel As Integer
        Get
            Return 2
        End Get
    End Property

    Public Overrides Sub ClearRGBA(src As IntPtr, srcStride As Integer, sz As Size)
        LIBC.memset(src, 0, New IntPtr(srcStride * sz.Height))
    End Sub

    Public Overrides Sub ClearDest(dst As IntPtr, dstStride As Integer, sz As Size)
        Dim rgb(((sz.Width * 2) - 1)) As Byte
        For i As Integer = 0 To rgb.Length - 1 Step 2
            ' UYVY black is chroma 128 and luma 16, repeated as 128, 16 pairs across each row.
            rgb(i) = 128
            rgb(i + 1) = 16
        Next
        For i As Integer = 0 To sz.Height - 1
            ' Rows are addressed by dstStride, so any padding beyond Width * 2 bytes is left
            ' untouched.
            Dim ptr As IntPtr = New IntPtr(dst.ToInt64 + (dstStride * i))
            Marshal.Copy(rgb, 0, ptr, sz.Width * 2)
        Next
    End Sub

    Public Overrides ReadOnly Property PixelAlign As Integer
        Get
            Return 16
        End Get
    End Property

End Class
