' Moves pixels from engine surfaces or raw data into 32-bit ARGB bitmaps, and converts colours
' between byte channels and 0-to-1 floating channels. Both ToBitmap paths lock source and
' destination memory and hand the rows to StrideCopy.
Imports GraphicsEngine
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class GDIHelper

    Public Shared Function ToBitmap(ByVal s As GraphicsSurface) As Bitmap
        Dim b As Bitmap = New Bitmap(s.Size.Width, s.Size.Height, PixelFormat.Format32bppArgb)
        ToBitmap(s, b, Point.Empty)
        Return b
    End Function

    ''' <summary>
    ''' The bitmap region at dst must fit the surface's full size. The surface is unlocked in
    ''' Finally even when LockBits fails.
    ''' </summary>
    Public Shared Sub ToBitmap(ByVal s As GraphicsSurface, ByVal bmp As Bitmap, ByVal dst As Point)
        Dim data As BitmapData
        Dim scan0 As IntPtr = s.Lock
        Try
            data = bmp.LockBits(New Rectangle(dst, New Size(s.Size.Width, s.Size.Height)), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            StrideCopy(scan0, s.Stride, data.Scan0, data.Stride, New Size(s.Size.Width * 4, s.Size.Height))
            bmp.UnlockBits(data)
        Finally
            s.Unlock()
        End Try
    End Sub

    ''' <summary>
    ''' Copies sz.Width bytes from each of sz.Height rows, stepping each pointer by its own stride
    ''' so row padding is skipped. Callers pass the width times 4 for 32-bit pixels: a
    ''' 100-pixel-wide image copies 400 bytes per row even if a stride is larger.
    ''' </summary>
    Public Shared Sub StrideCopy(ByVal src As IntPtr, ByVal srcStride As Integer, ByVal dst As IntPtr, ByVal dstStride As Integer, ByVal sz As Size)
        For i As Integer = 0 To sz.Height - 1
            Kernel32.CopyMemory(dst, src, CUInt(sz.Width))
            src = New IntPtr(src.ToInt64 + srcStride)
            dst = New IntPtr(dst.ToInt64 + dstStride)
        Next
    End Sub

    Public Shared Function ToBitmap(ByVal d As GraphicsData) As Bitmap
        Dim bmp As Bitmap = New Bitmap(d.Size.Width, d.Size.Height, PixelFormat.Format32bppArgb)
        Dim data As BitmapData = bmp.LockBits(New Rectangle(Point.Empty, New Size(d.Size.Width, d.Size.Height)), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        StrideCopy(d.Data, d.Stride, data.Scan0, data.Stride, New Size(d.Size.Width * 4, d.Size.Height))
        bmp.UnlockBits(data)
        Return bmp
    End Function

    ''' <summary>
    ''' Each byte channel is divided by 255; for example, 128 becomes about 0.502.
    ''' </summary>
    Public Shared Function FromColor(ByVal c As Color) As ColorF
        Dim cx As ColorF
        cx = New ColorF
        cx.R = c.R
        cx.R /= 255
        cx.G = c.G
        cx.G /= 255
        cx.B = c.B
        cx.B /= 255
        cx.A = c.A
        cx.A /= 255
        Return cx
    End Function

    Public Shared Function ToColor(ByVal f As ColorF) As Color
        ' Channels are clamped to 0..1 before scaling. Example: 0.5 gives CInt(127.5), which
        ' rounds to even as 128.
        If f.R > 1 Then f.R = 1
        If f.G > 1 Then f.G = 1
        If f.B > 1 Then f.B = 1
        If f.A > 1 Then f.A = 1
        If f.R < 0 Then f.R = 0
        If f.G < 0 Then f.G = 0
        If f.B < 0 Then f.B = 0
        If f.A < 0 Then f.A = 0
        Return Color.FromArgb(CInt(f.A * 255), CInt(f.R * 255), CInt(f.G * 255), CInt(f.B * 255))
    End Function

End Class
