''' <summary>
''' Adds a Direct2D bitmap view to a Direct3D 11 surface. The first constructor creates a 96-DPI,
''' premultiplied-alpha bitmap over the underlying DXGI surface and picks the format from the
''' requested pixel format. It uses 16-bit RGBA, or BC3 for DXT5 without the target option so it
''' cannot be drawn into, or B8G8R8A8 otherwise. A failing HRESULT is thrown as an exception. The
''' second constructor adopts an existing bitmap for a dynamic surface of the given size, and
''' disposal releases the bitmap before the base surface.
''' </summary>
Public Class D2D1Surface
    Inherits D3D11Surface


#Region "Variables"
    Private m_Bitmap As ID2D1Bitmap1
#End Region

#Region "Constructor"
    Public Sub New(ByVal dev As D2D1Device, ByVal props As GraphicsEngine.GraphicsSurfaceProperties, ByVal ctx As ID2D1DeviceContext, ByVal proxy As Boolean, ByVal data As GraphicsEngine.GraphicsData)
        MyBase.New(dev, props, proxy, data)

        Dim p As New D2D1_BITMAP_PROPERTIES1()
        p.dpiX = 96
        p.dpiY = 96
        p.bitmapOptions = D2D1_BITMAP_OPTIONS.D2D1_BITMAP_OPTIONS_TARGET
        If props.PixelFormat = GraphicsEngine.GraphicsPixelFormat.R16G16B16A16 Then
            p.pixelFormat.format = DXGI_FORMAT.DXGI_FORMAT_R16G16B16A16_UNORM
        ElseIf props.PixelFormat = GraphicsEngine.GraphicsPixelFormat.DXT5 Then
            p.pixelFormat.format = DXGI_FORMAT.DXGI_FORMAT_BC3_UNORM
            p.bitmapOptions = D2D1_BITMAP_OPTIONS.D2D1_BITMAP_OPTIONS_NONE
        Else
            p.pixelFormat.format = DXGI_FORMAT.DXGI_FORMAT_B8G8R8A8_UNORM
        End If
        p.pixelFormat.alphaMode = D2D1_ALPHA_MODE.D2D1_ALPHA_MODE_PREMULTIPLIED
        Runtime.InteropServices.Marshal.ThrowExceptionForHR(ctx.CreateBitmapFromDxgiSurface(m_Surface.ComPointer, p, m_Bitmap))
    End Sub

    Public Sub New(ByVal dev As D2D1Device, ByVal sz As GraphicsEngine.GraphicsSize, ByVal b As ID2D1Bitmap1)
        MyBase.New(dev, GraphicsEngine.GraphicsSurfaceProperties.Create(sz, GraphicsEngine.GraphicsSurfaceType.Dynamic), b)
        m_Bitmap = b
    End Sub

#End Region

#Region "Properties"
    Friend ReadOnly Property Bitmap As ID2D1Bitmap1
        Get
            Return m_Bitmap
        End Get
    End Property

#End Region

#Region "Methods"
    Protected Overrides Sub DisposeInternal()
        If m_Bitmap IsNot Nothing Then
            Runtime.InteropServices.Marshal.ReleaseComObject(m_Bitmap)
            m_Bitmap = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
#End Region

End Class
