' Declares the Direct2D factory as a COM interface, listing its geometry, stroke style and render
' target methods in native slot order. CreateDevice follows last and turns a DXGI device into a
' Direct2D device. Results come back through ByRef arguments, and success or failure through the
' HRESULT Integer.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports SlimDX.Direct2D
Imports SlimDX.DXGI

#Region "Functions"

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
 Guid("bb12d362-daee-4b9a-aa1d-14ba401cfa1f")> _
Public Interface ID2D1Factory1 'no base interface

    <PreserveSig()> _
    Function ReloadSystemMetrics() As Integer

    <PreserveSig()> _
    Function GetDesktopDpi( _
                ByRef dpiX As Single, _
                ByRef dpiY As Single _
                ) As Integer

    <PreserveSig()> _
    Function CreateRectangleGeometry( _
                ByRef rectangle As D2D1_RECT_F, _
                ByRef rectangleGeometry As ID2D1RectangleGeometry _
                ) As Integer

    <PreserveSig()> _
    Function CreateRoundedRectangleGeometry() As Integer

    <PreserveSig()> _
    Function CreateEllipseGeometry() As Integer

    <PreserveSig()> _
    Function CreateGeometryGroup() As Integer

    <PreserveSig()> _
    Function CreateTransformedGeometry( _
                ByVal sourceGeometry As ID2D1Geometry, _
                ByRef transform As D2D1_MATRIX_3X2_F, _
                ByRef transformedGeometry As ID2D1TransformedGeometry _
                ) As Integer

    <PreserveSig()> _
    Function CreatePathGeometry(ByRef pathGeometry As ID2D1PathGeometry) As Integer

    ''' <summary>
    ''' dashes points at dashesCount Single values, so IntPtr.Zero with a count of 0 passes no
    ''' custom dash pattern.
    ''' </summary>
    <PreserveSig()> _
    Function CreateStrokeStyle( _
               ByRef props As D2D1_STROKE_STYLE_PROPERTIES, _
               ByVal dashes As IntPtr, _
               ByVal dashesCount As UInt32, _
               ByRef strokeStyle As ID2D1StrokeStyle _
               ) As Integer

    <PreserveSig()> _
    Function CreateDrawingStateBlock() As Integer

    <PreserveSig()> _
    Function CreateWicBitmapRenderTarget() As Integer

    <PreserveSig()> _
    Function CreateHwndRenderTarget() As Integer

    ''' <summary>
    ''' renderTarget receives a raw interface pointer instead of a wrapped object. The caller owns
    ''' that reference and releases it with Marshal.Release.
    ''' </summary>
    <PreserveSig()> _
    Function CreateDxgiSurfaceRenderTarget( _
                ByVal dxgiSurface As IntPtr, _
                ByRef renderTargetProperties As D2D1_RENDER_TARGET_PROPERTIES, _
                ByRef renderTarget As IntPtr _
                ) As Integer

    <PreserveSig()> _
    Function CreateDCRenderTarget() As Integer

    ''' <summary>
    ''' Last slot, placed after every inherited factory method; adding or removing a declaration
    ''' above it would send this call to a different native method.
    ''' </summary>
    <PreserveSig()> _
    Function CreateDevice( _
                ByVal dxgiDevice As IDXGIDevice, _
                ByRef d2dDevice As ID2D1Device _
                ) As Integer

End Interface


#End Region
