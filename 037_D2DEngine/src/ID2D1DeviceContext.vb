' Declares the Direct2D device context as a COM interface that .NET calls through its vtable, so
' each declared method maps by position, not by name, onto a native slot. The declarations run
' from the resource method, through the render target methods, to the device context's own
' methods, and every later slot depends on the count and order of the ones above it. Resources
' made here, such as brushes, gradient stop collections, bitmaps and effects, are passed back into
' the draw calls, which run between BeginDraw and EndDraw on the image chosen with SetTarget.
' PreserveSig makes failures come back as HRESULT integers instead of exceptions.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports SlimDX.Direct2D

#Region "Functions"

''' <summary>
''' InterfaceIsIUnknown makes the runtime place the first declared method right after
''' QueryInterface, AddRef and Release. No .NET base interface is declared, so the inherited native
''' methods are repeated here in their slot order.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
 Guid("e8f7fe7a-191c-466d-ad95-975678bda998")> _
Public Interface ID2D1DeviceContext

    ''' <summary>
    ''' Hands back, as a COM object, the factory the context was created from. The caller must test
    ''' the returned HRESULT, because PreserveSig stops the runtime from throwing on failure.
    ''' </summary>
    <PreserveSig()> _
    Function GetFactory(ByRef factory As ID2D1Factory1) As Integer

    ''' <summary>
    ''' Declared without parameters so that it holds its slot and the methods after it line up. Its
    ''' name is reused by a later CreateBitmap with a full parameter list, which occupies a separate
    ''' slot.
    ''' </summary>
    <PreserveSig()> _
    Function CreateBitmap() As Integer

    <PreserveSig()> _
    Function CreateBitmapFromWicBitmap() As Integer

    <PreserveSig()> _
    Function CreateSharedBitmap() As Integer

    ''' <summary>
    ''' ByRef on a structure marshals a pointer to it, which matches the native pointer parameter.
    ''' brushProperties is an IntPtr so that IntPtr.Zero can be sent as a null pointer, which a
    ''' ByRef structure can't express. The new brush comes back through the ByRef interface
    ''' argument.
    ''' </summary>
    <PreserveSig()> _
    Function CreateBitmapBrush( _
                ByVal bitmap As ID2D1Bitmap1, _
                ByRef bitmapBrushProperties As D2D1_BITMAP_BRUSH_PROPERTIES, _
                ByVal brushProperties As IntPtr, _
                ByRef bitmapBrush As ID2D1Brush _
                ) As Integer

    <PreserveSig()> _
    Function CreateSolidColorBrush( _
                ByRef color As D2D1_COLOR_F, _
                ByVal brushProperties As IntPtr, _
                ByRef solidColorBrush As ID2D1Brush _
                ) As Integer

    ''' <summary>
    ''' The stop array is marshaled as a pointer to its first element, and the native side reads
    ''' gradientStopsCount stops from it, so the count must not exceed the array length. For
    ''' example, stops at positions 0 and 1 go with a count of 2. The resulting collection feeds the
    ''' linear and radial gradient brush calls below.
    ''' </summary>
    <PreserveSig()> _
    Function CreateGradientStopCollection( _
                <MarshalAs(UnmanagedType.LPArray)> ByVal gradientStops As D2D1_GRADIENT_STOP(), _
                ByVal gradientStopsCount As UInt32, _
                ByVal colorInterpolationGamma As D2D1_GAMMA, _
                ByVal extendMode As D2D1_EXTEND_MODE, _
                ByRef gradientStopCollection As ID2D1GradientStopCollection _
                ) As Integer

    <PreserveSig()> _
    Function CreateLinearGradientBrush( _
                ByRef linearGradientBrushProperties As D2D1_LINEAR_GRADIENT_BRUSH_PROPERTIES, _
                ByVal brushProperties As IntPtr, _
                ByVal gradientStopCollection As ID2D1GradientStopCollection, _
                ByRef linearGradientBrush As ID2D1Brush _
                ) As Integer

    <PreserveSig()> _
    Function CreateRadialGradientBrush( _
                ByRef radialGradientBrushProperties As D2D1_RADIAL_GRADIENT_BRUSH_PROPERTIES, _
                ByVal brushPropertis As IntPtr, _
                ByVal gradientStopCollection As ID2D1GradientStopCollection, _
                ByRef radialGradientBrush As ID2D1Brush _
                ) As Integer

    <PreserveSig()> _
    Function CreateCompatibleRenderTarget() As Integer

    <PreserveSig()> _
    Function CreateLayer() As Integer

    <PreserveSig()> _
    Function CreateMesh() As Integer

    ''' <summary>
    ''' Points go by value, as the native method takes them, while the rectangle and ellipse calls
    ''' below pass their shapes by pointer. A strokeStyle of Nothing marshals as a null pointer,
    ''' giving the default stroke. Draw and fill calls return nothing, so their errors surface in
    ''' the HRESULT of Flush or EndDraw.
    ''' </summary>
    <PreserveSig()> _
    Sub DrawLine( _
               ByVal point0 As D2D1_POINT_2F, _
               ByVal point1 As D2D1_POINT_2F, _
               ByVal brush As ID2D1Brush, _
               ByVal strokeWidth As Single, _
               ByVal strokeStyle As ID2D1StrokeStyle _
               )

    <PreserveSig()> _
    Sub DrawRectangle( _
               ByRef rect As D2D1_RECT_F, _
               ByVal brush As ID2D1Brush, _
               ByVal strokeWidth As Single, _
               ByVal strokeStyle As ID2D1StrokeStyle _
               )

    <PreserveSig()> _
    Sub FillRectangle( _
               ByRef rect As D2D1_RECT_F, _
               ByVal brush As ID2D1Brush _
               )

    <PreserveSig()> _
    Sub DrawRoundedRectangle( _
               ByRef roundedRect As D2D1_ROUNDED_RECT, _
               ByVal brush As ID2D1Brush, _
               ByVal strokeWidth As Single, _
               ByVal strokeStyle As ID2D1StrokeStyle _
               )

    <PreserveSig()> _
    Sub FillRoundedRectangle( _
               ByRef roundedRect As D2D1_ROUNDED_RECT, _
               ByVal brush As ID2D1Brush _
               )

    <PreserveSig()> _
    Sub DrawEllipse( _
               ByRef ellipse As D2D1_ELLIPSE, _
               ByVal brush As ID2D1Brush, _
               ByVal strokeWidth As Single, _
               ByVal strokeStyle As ID2D1StrokeStyle _
               )

    <PreserveSig()> _
    Sub FillEllipse( _
               ByRef ellipse As D2D1_ELLIPSE, _
               ByVal brush As ID2D1Brush _
               )

    <PreserveSig()> _
    Sub DrawGeometry( _
               ByVal geometry As ID2D1Geometry, _
               ByVal brush As ID2D1Brush, _
               ByVal strokeWidth As Single, _
               ByVal strokeStyle As ID2D1StrokeStyle _
               )

    ''' <summary>
    ''' opacityBrush is an IntPtr so that IntPtr.Zero passes no opacity brush.
    ''' </summary>
    <PreserveSig()> _
    Sub FillGeometry( _
               ByVal geometry As ID2D1Geometry, _
               ByVal brush As ID2D1Brush, _
               ByVal opacityBrush As IntPtr _
               )

    <PreserveSig()> _
    Sub FillMesh()

    <PreserveSig()> _
    Sub FillOpacityMask( _
               ByVal opacityMask As ID2D1Bitmap, _
               ByVal brush As ID2D1Brush, _
               ByVal content As D2D1_OPACITY_MASK_CONTENT, _
               ByRef destinationRectangle As D2D1_RECT_F, _
               ByRef sourceRectangle As D2D1_RECT_F _
               )

    ''' <summary>
    ''' This is the render target's five-argument DrawBitmap. Both rectangles go by pointer, so this
    ''' declaration can't pass null for either of them.
    ''' </summary>
    <PreserveSig()> _
    Sub DrawBitmap( _
               ByVal bitmap As ID2D1Bitmap, _
               ByRef destinationRectangle As D2D1_RECT_F, _
               ByVal opacity As Single, _
               ByVal interpolationMode As D2D1_INTERPOLATION_MODE, _
               ByRef soureRectangle As D2D1_RECT_F _
               )

    ''' <summary>
    ''' LPWStr marshals the String as a null-terminated UTF-16 buffer, but the native side reads
    ''' textLength characters. Passing text.Length therefore draws the whole string; for example,
    ''' "Score" goes with a textLength of 5.
    ''' </summary>
    <PreserveSig()> _
    Sub DrawText( _
               <MarshalAs(UnmanagedType.LPWStr)> ByVal text As String, _
               ByVal textLength As UInt32, _
               ByVal textFormat As IDWriteTextFormat, _
               ByRef layoutRect As D2D1_RECT_F, _
               ByVal defaultForegroundBrush As ID2D1Brush, _
               ByVal options As D2D1_DRAW_TEXT_OPTIONS, _
               ByVal measuringMode As DWRITE_MEASURING_MODE _
               )

    <PreserveSig()> _
    Sub DrawTextLayout( _
               ByVal origin As D2D1_POINT_2F, _
               ByVal textLayout As IDWriteTextLayout, _
               ByVal defaultForegroundBrush As ID2D1Brush, _
               ByVal options As D2D1_DRAW_TEXT_OPTIONS _
               )

    <PreserveSig()> _
    Sub DrawGlyphRun()

    <PreserveSig()> _
    Sub SetTransform()

    ''' <summary>
    ''' The current transform is written into the caller's matrix through the ByRef argument.
    ''' </summary>
    <PreserveSig()> _
    Sub GetTransform(ByRef transform As D2D1_MATRIX_3X2_F)

    <PreserveSig()> _
    Sub SetAntialiasMode(ByVal antialiasMode As D2D1_ANTIALIAS_MODE)

    <PreserveSig()> _
    Function GetAntialiasMode() As D2D1_ANTIALIAS_MODE

    <PreserveSig()> _
    Sub SetTextAntialiasMode( _
               ByVal textAntialiasMode As D2D1_TEXT_ANTIALIAS_MODE _
               )

    <PreserveSig()> _
    Function GetTextAntialiasMode() As D2D1_TEXT_ANTIALIAS_MODE

    <PreserveSig()> _
    Sub SetTextRenderingParams()

    <PreserveSig()> _
    Sub GetTextRenderingParams()

    <PreserveSig()> _
    Sub SetTags()

    <PreserveSig()> _
    Sub GetTags()

    <PreserveSig()> _
    Sub PushLayer()

    <PreserveSig()> _
    Sub PopLayer()

    ''' <summary>
    ''' Optional ByRef parameters let callers leave out the tags; VB then passes a temporary holding
    ''' 0 and discards whatever is written to it. The HRESULT reports errors from drawing queued
    ''' since the last flush.
    ''' </summary>
    <PreserveSig()> _
    Function Flush(Optional ByRef tag1 As UInt64 = 0, Optional ByRef tag2 As UInt64 = 0) As Integer

    <PreserveSig()> _
    Sub SaveDrawingState()

    <PreserveSig()> _
    Sub RestoreDrawingState()

    <PreserveSig()> _
    Sub PushAxisAlignedClip()

    <PreserveSig()> _
    Sub PopAxisAlignedClip()

    <PreserveSig()> _
    Sub Clear(ByRef clearColor As D2D1_COLOR_F)

    ''' <summary>
    ''' Starts a batch of drawing; the draw calls between here and EndDraw render into the image set
    ''' by SetTarget.
    ''' </summary>
    <PreserveSig()> _
    Sub BeginDraw()

    ''' <summary>
    ''' Closes the batch opened by BeginDraw and returns its HRESULT. When drawing failed, the two
    ''' tags receive the values that were current when the error occurred.
    ''' </summary>
    <PreserveSig()> _
    Function EndDraw(ByRef tag1 As UInt64, ByRef tag2 As UInt64) As Integer

    <PreserveSig()> _
    Function GetPixelFormat() As D2D1_PIXEL_FORMAT

    <PreserveSig()> _
    Sub SetDpi()

    <PreserveSig()> _
    Sub GetDpi(ByRef dpiX As Single, ByRef dpiY As Single)

    <PreserveSig()> _
    Function GetSize() As Integer

    <PreserveSig()> _
    Function GetPixelSize() As Integer

    <PreserveSig()> _
    Function GetMaximumBitmapSize() As Integer

    <PreserveSig()> _
    Function IsSupported() As Boolean

    ''' <summary>
    ''' First method of the device context's own part of the vtable; everything from here down comes
    ''' after the full render target block. srcData points at rows of pitch bytes each, or is
    ''' IntPtr.Zero for an uninitialized bitmap. For example, a 256-pixel-wide 32-bit bitmap has a
    ''' pitch of 256 × 4 = 1024.
    ''' </summary>
    <PreserveSig()> _
    Function CreateBitmap( _
                ByVal size As D2D1_SIZE_U, _
                ByVal srcData As IntPtr, _
                ByVal pitch As UInt32, _
                ByRef bitmapProperties As D2D1_BITMAP_PROPERTIES1, _
                ByRef bitmap As ID2D1Bitmap1 _
                ) As Integer

    ''' <summary>
    ''' The Object parameter makes this signature differ from the earlier parameterless declaration
    ''' of the same name, which VB needs in order to accept both. Each declaration still takes its
    ''' own slot.
    ''' </summary>
    <PreserveSig()> _
    Function CreateBitmapFromWicBitmap(ByVal extra As Object) As Integer

    <PreserveSig()> _
    Function CreateColorContext() As Integer

    <PreserveSig()> _
    Function CreateColorContextFromFilename() As Integer

    <PreserveSig()> _
    Function CreateColorContextFromWicColorContext() As Integer

    ''' <summary>
    ''' surface is a raw pointer to a DXGI surface, so passing it does not change who holds
    ''' references to it. The bitmap built over the surface comes back through bitmap, and handing
    ''' that bitmap to SetTarget makes the surface the drawing destination.
    ''' </summary>
    <PreserveSig()> _
    Function CreateBitmapFromDxgiSurface( _
                ByVal surface As IntPtr, _
                ByRef bitmapProperties As D2D1_BITMAP_PROPERTIES1, _
                ByRef bitmap As ID2D1Bitmap1 _
                ) As Integer

    ''' <summary>
    ''' effectId goes by pointer to the GUID that names the effect. The returned effect is
    ''' configured with its SetValue and SetInput methods, and its output is drawn with DrawImage.
    ''' </summary>
    <PreserveSig()> _
    Function CreateEffect( _
                ByRef effectId As Guid, _
                ByRef effect As ID2D1Effect _
                ) As Integer

    ''' <summary>
    ''' Device-context overload with colour space, buffer precision and interpolation arguments, in
    ''' a slot after the render target version. The same rule applies: gradientStopsCount may not
    ''' exceed the array length.
    ''' </summary>
    <PreserveSig()> _
    Function CreateGradientStopCollection( _
                <MarshalAs(UnmanagedType.LPArray)> ByVal gradientStops As D2D1_GRADIENT_STOP(), _
                ByVal gradientStopsCount As UInt32, _
                ByVal preInterpolationSpace As D2D1_COLOR_SPACE, _
                ByVal postInterpolationSpace As D2D1_COLOR_SPACE, _
                ByVal bufferPrecision As D2D1_BUFFER_PRECISION, _
                ByVal extendMode As D2D1_EXTEND_MODE, _
                ByVal colorInterpolationMode As D2D1_COLOR_INTERPOLATION_MODE, _
                ByRef gradientStopCollection As ID2D1GradientStopCollection _
                ) As Integer

    <PreserveSig()> _
    Function CreateImageBrush() As Integer

    <PreserveSig()> _
    Function CreateBitmapBrush(ByVal extra As Object) As Integer

    <PreserveSig()> _
    Function CreateCommandList() As Integer

    <PreserveSig()> _
    Function IsDxgiFormatSupported() As Boolean

    <PreserveSig()> _
    Function IsBufferPrecisionSupported() As Boolean

    <PreserveSig()> _
    Sub GetImageLocalBounds(ByVal image As ID2D1Image, ByRef localBounds As D2D1_RECT_F)

    <PreserveSig()> _
    Sub GetImageWorldBounds(ByVal image As ID2D1Image, ByRef worldBounds As D2D1_RECT_F)

    <PreserveSig()> _
    Function GetGlyphRunWorldBounds() As Integer

    <PreserveSig()> _
    Sub GetDevice()

    ''' <summary>
    ''' Chooses the image that later draws render into; GetTarget hands the current one back through
    ''' its ByRef argument.
    ''' </summary>
    <PreserveSig()> _
    Sub SetTarget(ByVal image As ID2D1Image)

    <PreserveSig()> _
    Sub GetTarget(ByRef image As ID2D1Image)

    <PreserveSig()> _
    Sub SetRenderingControls()

    <PreserveSig()> _
    Sub GetRenderingControls()

    <PreserveSig()> _
    Sub SetPrimitiveBlend()

    <PreserveSig()> _
    Sub GetPrimitiveBlend()

    <PreserveSig()> _
    Sub SetUnitMode()

    <PreserveSig()> _
    Function GetUnitMode() As UInt32

    <PreserveSig()> _
    Sub DrawGlyphRun(ByVal extra As Object)

    ''' <summary>
    ''' targetOffset goes by pointer, while imageRectangle is an IntPtr so that IntPtr.Zero can pass
    ''' no rectangle. For example, an offset of 10, 20 moves the image's origin 10 units right and
    ''' 20 units down.
    ''' </summary>
    <PreserveSig()> _
    Sub DrawImage( _
               ByVal image As ID2D1Image, _
               ByRef targetOffset As D2D1_POINT_2F, _
               ByVal imageRectangle As IntPtr, _
               ByVal interpolationMode As D2D1_INTERPOLATION_MODE, _
               ByVal compositeMode As D2D1_COMPOSITE_MODE _
               )

    <PreserveSig()> _
    Sub DrawGdiMetafile()

    ''' <summary>
    ''' Last slot declared. The perspectiveTransform IntPtr separates this overload from the earlier
    ''' DrawBitmap and can be IntPtr.Zero for no transform.
    ''' </summary>
    <PreserveSig()> _
    Sub DrawBitmap( _
               ByVal bitmap As ID2D1Bitmap, _
               ByRef destinationRectangle As D2D1_RECT_F, _
               ByVal opacity As Single, _
               ByVal interpolationMode As D2D1_INTERPOLATION_MODE, _
               ByRef sourceRectangle As D2D1_RECT_F, _
               ByVal perspectiveTransform As IntPtr _
               )
End Interface

#End Region
