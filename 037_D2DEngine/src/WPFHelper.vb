Imports System.Runtime.InteropServices
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports GraphicsEngine

''' <summary>
''' Image loading and saving for the Direct3D devices through the WPF imaging codecs.
''' </summary>
Public Class WPFHelper

    ''' <summary>
    ''' Decodes any image WPF reads (PNG, JPEG, BMP, GIF, TIFF) into a premultiplied BGRA
    ''' Direct2D surface.
    ''' </summary>
    Public Shared Function CreateSurfaceFromStream(ByVal dev As D2D1Device, ByVal s As IO.Stream) As GraphicsSurface
        Dim decoder As BitmapDecoder = BitmapDecoder.Create(s, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
        Dim src As New FormatConvertedBitmap(decoder.Frames(0), PixelFormats.Pbgra32, Nothing, 0)
        Dim sz As New GraphicsSize(src.PixelWidth, src.PixelHeight)
        Dim stride As Integer = sz.Width * 4
        Dim pixels(stride * sz.Height - 1) As Byte
        src.CopyPixels(pixels, stride, 0)
        Return CreateSurface(dev, sz, GraphicsPixelFormat.B8G8R8A8, pixels, stride)
    End Function

    ''' <summary>
    ''' Reads a DDS file holding DXT5 (BC3) blocks: a 4-byte magic, a 124-byte header with the
    ''' height at byte 12, the width at byte 16 and the FourCC at byte 84, then the top mip level.
    ''' </summary>
    Public Shared Function CreateSurfaceFromStreamDDS(ByVal dev As D2D1Device, ByVal s As IO.Stream) As GraphicsSurface
        Dim header(127) As Byte
        If s.Read(header, 0, header.Length) < header.Length OrElse Text.Encoding.ASCII.GetString(header, 0, 4) <> "DDS " Then
            Throw New GraphicsException("Invalid DDS file.")
        End If
        If Text.Encoding.ASCII.GetString(header, 84, 4) <> "DXT5" Then
            Throw New GraphicsException("Only DXT5 DDS files are supported.")
        End If
        Dim sz As New GraphicsSize(BitConverter.ToInt32(header, 16), BitConverter.ToInt32(header, 12))
        ' One 16-byte block covers 4x4 pixels, so a row of blocks spans 4 pixel rows.
        Dim stride As Integer = Math.Max(1, (sz.Width + 3) \ 4) * 16
        Dim pixels(stride * sz.Height - 1) As Byte
        Dim blockRows As Integer = Math.Max(1, (sz.Height + 3) \ 4)
        Dim n As Integer = 0
        While n < stride * blockRows
            Dim r As Integer = s.Read(pixels, n, stride * blockRows - n)
            If r <= 0 Then Throw New GraphicsException("Invalid DDS file.")
            n += r
        End While
        Return CreateSurface(dev, sz, GraphicsPixelFormat.BC3, pixels, stride)
    End Function

    Private Shared Function CreateSurface(ByVal dev As D2D1Device, ByVal sz As GraphicsSize, ByVal fmt As GraphicsPixelFormat, ByVal pixels() As Byte, ByVal stride As Integer) As GraphicsSurface
        Dim h As GCHandle = GCHandle.Alloc(pixels, GCHandleType.Pinned)
        Try
            Dim data As New GraphicsData With {.Data = h.AddrOfPinnedObject, .Stride = stride, .Size = sz}
            Return dev.CreateSurfaceFromData(GraphicsSurfaceProperties.Create(sz, GraphicsSurfaceType.Direct2D, fmt), data)
        Finally
            h.Free()
        End Try
    End Function

    ''' <summary>
    ''' Copies the surface into a CPU-readable surface of the same size and writes it as PNG.
    ''' </summary>
    Public Shared Sub SaveSurfaceToStream(ByVal s As D3D11Surface, ByVal stream As IO.Stream)
        Dim dev As D3D11Device = s.Device
        Dim props As GraphicsSurfaceProperties = GraphicsSurfaceProperties.Create(s.Size, GraphicsSurfaceType.DX11Read, s.Properties.PixelFormat)
        Using staging As GraphicsSurface = dev.CreateSurfaceInternal(props, False)
            dev.GetContext.CopySurface(s, staging)
            Dim p As IntPtr = staging.Lock()
            Try
                Dim src As BitmapSource = BitmapSource.Create(s.Size.Width, s.Size.Height, 96, 96, PixelFormats.Pbgra32, Nothing, p, staging.Stride * s.Size.Height, staging.Stride)
                Dim png As New PngBitmapEncoder
                png.Frames.Add(BitmapFrame.Create(src))
                png.Save(stream)
            Finally
                staging.Unlock()
            End Try
        End Using
    End Sub

End Class
