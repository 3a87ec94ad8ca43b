' Adds a Direct2D and DirectWrite layer on top of the Direct3D 11 device, producing the engine's
' surfaces, bitmaps, brushes, stroke styles, effects, shapes, text and font lists. CreateContext
' builds a chain of COM objects from the Direct3D device: a Direct2D factory, a device, and one
' device context that every drawing resource is created from, plus a shared DirectWrite factory
' for text and fonts. DisposeInternal releases that chain in reverse order before the base device
' goes away. Font names, font lists and opacity masks are built on first request and cached on the
' instance, so later calls return the same objects.
Imports GraphicsEngine
Imports System.Runtime.InteropServices
Imports SlimDX.Direct3D11

Public Class D2D1Device
    Inherits D3D11Device

    ''' <summary>
    ''' Device-independent Direct2D factory; stroke styles and path geometries are created here
    ''' rather than on the device context.
    ''' </summary>
    Private m_Factory As ID2D1Factory1
    Private m_D2Device As ID2D1Device
    Private m_D2Context As ID2D1DeviceContext
    ''' <summary>
    ''' The same object as the base m_DContext, held under its concrete type so internal render
    ''' calls need no cast.
    ''' </summary>
    Private m_Context As D2D1Context
    Private m_DWFactory As IDWriteFactory

    ''' <summary>
    ''' Sorted font family names, filled on the first call to GetFontFamilyNames and returned as the
    ''' same array afterwards.
    ''' </summary>
    Private m_FontFamilyCache As String()
    ''' <summary>
    ''' Opacity masks keyed by exact Single depth, so 0.5 and 0.50001 produce two separate 256x256
    ''' bitmaps.
    ''' </summary>
    Private m_OpacityMasks As New Dictionary(Of Single, D2D1Bitmap)

    Friend ReadOnly Property Factory As ID2D1Factory1
        Get
            Return m_Factory
        End Get
    End Property

    Friend ReadOnly Property DWFactory As IDWriteFactory
        Get
            Return m_DWFactory
        End Get
    End Property

    Public Sub New(ByVal fps As GraphicsEngine.GraphicsRational, ByVal warp As Boolean)
        ' The base constructor runs first; GetFontFamilyNames below needs m_DWFactory, which only
        ' CreateContext assigns, so CreateContext must already have run by this point.
        MyBase.New(fps, warp)

        GetFontFamilyNames()
        MyBase.GetDisplayFonts()

    End Sub

    Protected Overrides Sub CreateContext()
        ' D2D1CreateFactory returns whichever interface matches this IID, so ID2D1Factory1 here is
        ' what makes CreateDevice available.
        Dim factoryIID As Guid = GetType(ID2D1Factory1).GUID
        Marshal.ThrowExceptionForHR(D2D1.D2D1CreateFactory(D2D1_FACTORY_TYPE.D2D1_FACTORY_TYPE_MULTI_THREADED, _
                                                           factoryIID, _
                                                           New D2D1_FACTORY_OPTIONS(), _
                                                           m_Factory))

        ' The Direct2D device is built on the existing Direct3D device, reached through its DXGI
        ' interface, so both share one GPU device.
        Dim dxgiDevice As IDXGIDevice = Marshal.GetObjectForIUnknown(m_Device.ComPointer)
        Try
            Marshal.ThrowExceptionForHR(m_Factory.CreateDevice(dxgiDevice, _
                                                               m_D2Device))
        Finally
            ' The runtime callable wrapper is only needed for CreateDevice, so it is released in
            ' Finally whether or not device creation fails.
            Marshal.ReleaseComObject(dxgiDevice)
        End Try

        Marshal.ThrowExceptionForHR(m_D2Device.CreateDeviceContext(D2D1_DEVICE_CONTEXT_OPTIONS.D2D1_DEVICE_CONTEXT_OPTIONS_NONE, _
                                                                   m_D2Context))
        ' One device context is shared by every brush, effect and Direct2D surface this class
        ' creates.
        m_DContext = New D2D1Context(Me, m_D2Context)
        m_Context = CType(m_DContext, D2D1Context)

        Dim writeFactoryIID As Guid = GetType(IDWriteFactory).GUID
        ' DirectWrite comes last; a failure earlier in this method throws before m_DWFactory is
        ' set, which leaves the font helpers with no factory.
        Marshal.ThrowExceptionForHR(DWriteUnmanaged.DWriteCreateFactory(DWRITE_FACTORY_TYPE.DWRITE_FACTORY_TYPE_SHARED, _
                                                                        writeFactoryIID, _
                                                                        m_DWFactory))
    End Sub

    ''' <summary>
    ''' Releases in reverse order of creation, from DirectWrite and the context down to the factory,
    ''' and only then lets the base release the Direct3D device underneath. Setting each field to
    ''' Nothing makes a second call a no-op for these objects.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_DWFactory IsNot Nothing Then
            Marshal.ReleaseComObject(m_DWFactory)
            m_DWFactory = Nothing
        End If
        If m_D2Context IsNot Nothing Then
            Marshal.ReleaseComObject(m_D2Context)
            m_D2Context = Nothing
        End If
        If m_D2Device IsNot Nothing Then
            Marshal.ReleaseComObject(m_D2Device)
            m_D2Device = Nothing
        End If
        If m_Factory IsNot Nothing Then
            Marshal.ReleaseComObject(m_Factory)
            m_Factory = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub

    Public Overrides Function CreateSurface(ByVal props As GraphicsEngine.GraphicsSurfaceProperties) As GraphicsEngine.GraphicsSurface
        ' Public callers always get proxy set to True; pass a different flag through
        ' CreateSurfaceInternal.
        Return CreateSurfaceInternal(props, True)
    End Function

    Public Overrides Function CreateSurfaceInternal(ByVal props As GraphicsSurfaceProperties, ByVal proxy As Boolean) As GraphicsSurface
        Dim s As GraphicsEngine.GraphicsSurface
        ' Only Direct2D surfaces are handled here; every other surface type goes to the Direct3D
        ' 11 base.
        If props.Type = GraphicsSurfaceType.Direct2D Then
            s = New D2D1Surface(Me, props, m_D2Context, proxy, Nothing)
        Else
            s = MyBase.CreateSurfaceInternal(props, proxy)
        End If
        Return s

    End Function
    Public Function CreateSurfaceFromData(ByVal props As GraphicsEngine.GraphicsSurfaceProperties, ByVal data As GraphicsEngine.GraphicsData) As GraphicsEngine.GraphicsSurface
        Dim d2d1Surface As GraphicsEngine.GraphicsSurface
        ' Always builds a Direct2D surface from the supplied data, whatever props.Type says, with
        ' proxy set to True.
        d2d1Surface = New D2D1Surface(Me, props, m_D2Context, True, data)
        Return d2d1Surface

    End Function

    Public Overrides Function CreateBitmap(ByVal props As GraphicsEngine.GraphicsBitmapGeneratorProperties) As GraphicsEngine.GraphicsBitmapResource
        Dim res As GraphicsEngine.GraphicsBitmapResource

        Select Case props.Type
            ' The QR code is rendered by ZXing at props.Size, encoded to PNG in memory, and then
            ' loaded through the stream overload like any image file.
            Case GraphicsEngine.GraphicsBitmapGeneratorType.QRCode

                Dim qrCode As New ZXing.BarcodeWriter()
                qrCode.Format = ZXing.BarcodeFormat.QR_CODE

                Dim encOptions As New ZXing.Common.EncodingOptions()
                encOptions.Width = props.Size.Width
                encOptions.Height = props.Size.Height
                qrCode.Options = encOptions

                Using qrcodeImg = qrCode.Write(props.Value)
                    Using m As New IO.MemoryStream
                        qrcodeImg.Save(m, System.Drawing.Imaging.ImageFormat.Png)
                        ' Rewinds the stream so the loader reads the PNG from its first byte.
                        m.Position = 0
                        ' A unique name with no extension keeps each QR bitmap distinct and sends
                        ' it down the non-DDS load path.
                        Dim bitmapName As String = "qr:" + Guid.NewGuid().ToString()
                        res = CreateBitmap(bitmapName, m)
                    End Using
                End Using

            ' Generator types other than QRCode produce Nothing.
            Case Else
                res = Nothing
        End Select

        Return res
    End Function

    Public Overrides Function CreateBitmap(ByVal filename As String, ByVal m As System.IO.Stream) As GraphicsEngine.GraphicsBitmapResource
        Dim s As GraphicsSurface = Nothing
        ' The extension is compared in lower case, so "IMAGE.DDS" also takes the DDS loader.
        If IO.Path.GetExtension(filename).ToLower() = ".dds" Then
            s = WPFHelper.CreateSurfaceFromStreamDDS(Me, m)
        Else
            s = WPFHelper.CreateSurfaceFromStream(Me, m)
        End If
        ' The loader's surface is cast to D2D1Surface, so this throws if the helper returns
        ' another surface type.
        Return New D2D1Bitmap(s.Size, filename, CType(s, D2D1Surface), True)
    End Function

    Public Overrides Function CreateBitmap(filename As String) As GraphicsBitmapResource
        Dim fileUri As Uri = New Uri(filename, UriKind.RelativeOrAbsolute)
        Using memStream As New IO.MemoryStream
            ' Relative paths and absolute file: URIs are read from disk, using LocalPath for the
            ' URI form. Any other scheme, such as http, is downloaded with WebClient.
            If fileUri.IsAbsoluteUri = False OrElse fileUri.Scheme = Uri.UriSchemeFile Then
                Dim objData As Byte() = IO.File.ReadAllBytes(If(fileUri.IsAbsoluteUri, fileUri.LocalPath, filename))
                memStream.Write(objData, 0, objData.Length)
            Else
                Dim client As New Net.WebClient
                Dim objData As Byte() = client.DownloadData(filename)
                memStream.Write(objData, 0, objData.Length)
            End If
            ' Both branches buffer the whole content, then rewind it. The original filename is
            ' passed on so its extension still decides whether the DDS loader is used.
            memStream.Position = 0
            Return CreateBitmap(filename, memStream)
        End Using
    End Function

    Public Overrides Function GetContext() As GraphicsEngine.GraphicsContext
        Return m_Context
    End Function
    Friend ReadOnly Property D2Context As ID2D1DeviceContext
        Get
            Return m_D2Context
        End Get
    End Property

    Public Overrides Function CreateText(ByVal props As GraphicsEngine.GraphicsTextProperties) As GraphicsEngine.GraphicsText
        Return New D2D1Text(props, Me)
    End Function

    ''' <summary>
    ''' Builds a 256x256 mask in which the alpha rises toward the bottom of the surface, then caches
    ''' it by depth. Example: depth 0.25 puts the second stop at 0.75, so the top three quarters
    ''' stay transparent and the last quarter fades to white at 0.5 alpha.
    ''' </summary>
    Friend Function GetOpacityMask(ByVal depth As Single) As D2D1Bitmap
        Dim obj As D2D1Bitmap
        If m_OpacityMasks.ContainsKey(depth) Then
            obj = m_OpacityMasks(depth)
        Else
            Dim size As Integer = 256

            Dim props As New GraphicsSurfaceProperties
            props.Size = New GraphicsSize(size, size)
            props.Type = GraphicsEngine.GraphicsSurfaceType.Direct2D
            props.PixelFormat = GraphicsPixelFormat.B8G8R8A8_UNorm_Srgb

            ' Goes through CreateSurface, so the surface is a proxy Direct2D surface like any
            ' public one.
            Dim surface As D2D1Surface = CType(CreateSurface(props), D2D1Surface)

            'clear surface
            CType(m_Context, D3D11Context).Clear(surface, ColorF.Transparent)

            'create brush
            Dim brushProps As New GraphicsBrushProperties
            brushProps.Type = GraphicsBrushType.LinearGradient
            brushProps.StartPoint = New GraphicsVector2(0, 0)
            brushProps.EndPoint = New GraphicsVector2(0, 1)
            brushProps.Stops = {New GraphicsGradientStop, New GraphicsGradientStop, New GraphicsGradientStop}
            brushProps.Stops(0).Color = ColorF.Transparent
            brushProps.Stops(0).Position = 0
            brushProps.Stops(1).Color = ColorF.Transparent
            ' The clear band covers positions 0 to 1 - depth. A depth of 0 makes the whole mask
            ' transparent except the final stop, and a depth of 1 starts the fade at the top.
            brushProps.Stops(1).Position = 1 - depth
            brushProps.Stops(2).Color = ColorF.FromARGB(0.5, 1, 1, 1)
            brushProps.Stops(2).Position = 1
            ' The stops and the finished bitmap are passed to AddDisp, which ties them to this
            ' device instead of disposing them locally.
            AddDisp(brushProps.Stops(0))
            AddDisp(brushProps.Stops(1))
            AddDisp(brushProps.Stops(2))

            'gets the brush
            Using brush As D2D1LinearGradientBrush = CType(CreateBrush(brushProps), D2D1LinearGradientBrush)

                'creates the rectangle props
                Dim rectProps As New GraphicsRectangleProperties
                rectProps.Rectangle = New GraphicsRectangleF(0, 0, props.Size.Width, props.Size.Height)

                'render in the surface
                m_Context.BeginRender(surface)
                ' Uses the internal fill with the temporary brush between BeginRender and
                ' EndRender on the shared context; the brush is only needed while drawing and is
                ' disposed when the Using block ends.
                m_Context.FillRectangleInternal(brush, rectProps)
                m_Context.EndRender()

            End Using

            'creates the bitmap per the resulting surface
            Dim bitmap As New D2D1Bitmap(surface.Size, Nothing, surface, True)
            AddDisp(bitmap)

            'add the opacity mask to the collection
            m_OpacityMasks.Add(depth, bitmap)

            'return the opacity mask
            obj = bitmap

        End If
        Return obj
    End Function

    Public Overrides Function CreateBrush(ByVal props As GraphicsBrushProperties) As GraphicsBrushResource
        Dim brush As GraphicsBrushResource
        Select Case props.Type

            Case GraphicsBrushType.LinearGradient

                ' Both gradient types build a stop collection, create the brush from it, then
                ' release the local reference in Finally. The Direct2D brush keeps its own
                ' reference to the stops.
                Dim stops As ID2D1GradientStopCollection = CreateStopCollection(props)
                Try
                    Dim lp As New D2D1_LINEAR_GRADIENT_BRUSH_PROPERTIES
                    lp.startPoint.x = props.StartPoint.X
                    lp.startPoint.y = props.StartPoint.Y
                    lp.endPoint.x = props.EndPoint.X
                    lp.endPoint.y = props.EndPoint.Y
                    Dim res As ID2D1Brush = Nothing
                    ' IntPtr.Zero for the brush properties gives the Direct2D defaults of full
                    ' opacity and an identity transform.
                    Marshal.ThrowExceptionForHR(m_D2Context.CreateLinearGradientBrush(lp, _
                                                                                      IntPtr.Zero, _
                                                                                      stops, _
                                                                                      res))

                    brush = New D2D1LinearGradientBrush(res, props)
                Finally
                    Marshal.ReleaseComObject(stops)
                End Try

            Case GraphicsBrushType.RadialGradient
                Dim stops As ID2D1GradientStopCollection = CreateStopCollection(props)
                Try
                    Dim lp As New D2D1_RADIAL_GRADIENT_BRUSH_PROPERTIES
                    lp.center.x = props.Center.X
                    lp.center.y = props.Center.Y
                    lp.gradientOriginOffset.x = props.CenterOffset.X
                    lp.gradientOriginOffset.y = props.CenterOffset.Y
                    lp.radiusX = props.Radius.X
                    lp.radiusY = props.Radius.Y
                    Dim res As ID2D1Brush = Nothing
                    Marshal.ThrowExceptionForHR(m_D2Context.CreateRadialGradientBrush(lp, _
                                                                                      IntPtr.Zero, _
                                                                                      stops, _
                                                                                      res))

                    brush = New D2D1RadialGradientBrush(res, props)
                Finally
                    Marshal.ReleaseComObject(stops)
                End Try

            Case GraphicsBrushType.Bitmap
                ' props.Bitmap must hold resource properties whose resource is a D2D1Bitmap, or
                ' one of the casts throws.
                Dim b As D2D1Bitmap = CType(CType(props.Bitmap, GraphicsResourceProperties).GetResource(), D2D1Bitmap)
                brush = CreateBitmapBrushInternal(b, props)

            ' Any type not listed above, solid or otherwise, becomes a solid color brush from
            ' props.Color.
            Case Else
                Dim res As ID2D1Brush = Nothing
                Marshal.ThrowExceptionForHR(m_D2Context.CreateSolidColorBrush(D2D1_COLOR_F.FromColorF(props.Color), _
                                                                              IntPtr.Zero, _
                                                                              res))
                brush = New D2D1Brush(res, props)
        End Select
        Return brush

    End Function

    ''' <summary>
    ''' Extend modes are copied from WrapX and WrapY without conversion, and interpolation is always
    ''' linear. The source bitmap must wrap an ID2D1Bitmap1.
    ''' </summary>
    Friend Function CreateBitmapBrushInternal(ByVal b As D2D1Bitmap, ByVal props As GraphicsBrushProperties) As D2D1BitmapBrush
        Dim bmp As New D2D1_BITMAP_BRUSH_PROPERTIES()
        bmp.extendModeX = props.WrapX
        bmp.extendModeY = props.WrapY
        bmp.interpolationMode = D2D1_INTERPOLATION_MODE.D2D1_INTERPOLATION_MODE_LINEAR

        Dim res As ID2D1Brush = Nothing
        Marshal.ThrowExceptionForHR(m_D2Context.CreateBitmapBrush(CType(b.Bitmap, ID2D1Bitmap1), _
                                                                  bmp, _
                                                                  IntPtr.Zero, _
                                                                  res))

        Return New D2D1BitmapBrush(res, props, b)

    End Function

    Private Function CreateStopCollection(ByVal props As GraphicsBrushProperties) As ID2D1GradientStopCollection
        Dim gradient As ID2D1GradientStopCollection = Nothing
        ' Allocates one native stop per engine stop. If props.Stops is Nothing, reading Length
        ' throws.
        Dim stops As D2D1_GRADIENT_STOP() = New D2D1_GRADIENT_STOP(props.Stops.Length - 1) {}
        For i As Integer = 0 To props.Stops.Length - 1
            stops(i).color = D2D1_COLOR_F.FromColorF(props.Stops(i).Color)
            stops(i).position = props.Stops(i).Position
        Next

        ' Only WrapX sets the gradient's extend mode: Mirror gives mirror, Tile gives wrap, and
        ' anything else clamps.
        Dim wrap As D2D1_EXTEND_MODE = D2D1_EXTEND_MODE.D2D1_EXTEND_MODE_CLAMP
        If props.WrapX = GraphicsWrap.Mirror Then
            wrap = D2D1_EXTEND_MODE.D2D1_EXTEND_MODE_MIRROR
        ElseIf props.WrapX = GraphicsWrap.Tile Then
            wrap = D2D1_EXTEND_MODE.D2D1_EXTEND_MODE_WRAP
        End If

        ' Interpolation happens in premultiplied sRGB with an 8-bit buffer, so gradients toward
        ' transparent do not pick up dark fringes.
        Marshal.ThrowExceptionForHR(m_D2Context.CreateGradientStopCollection(stops, _
                                                                             CUInt(stops.Length), _
                                                                             D2D1_COLOR_SPACE.D2D1_COLOR_SPACE_SRGB, _
                                                                             D2D1_COLOR_SPACE.D2D1_COLOR_SPACE_SRGB, _
                                                                             D2D1_BUFFER_PRECISION.D2D1_BUFFER_PRECISION_8BPC_UNORM, _
                                                                             wrap, _
                                                                             D2D1_COLOR_INTERPOLATION_MODE.D2D1_COLOR_INTERPOLATION_MODE_PREMULTIPLIED, _
                                                                             gradient))

        Return gradient
    End Function

    Public Overrides Function CreateStrokeStyle(ByVal props As GraphicsStrokeStyleProperties) As GraphicsStrokeStyleResource
        Dim ssprops As D2D1_STROKE_STYLE_PROPERTIES = New D2D1_STROKE_STYLE_PROPERTIES()
        Select Case props.DashStyle
            Case GraphicsDashStyle.Dash
                ssprops.dashStyle = D2D1_DASH_STYLE.D2D1_DASH_STYLE_DASH
            Case GraphicsDashStyle.DashDot
                ssprops.dashStyle = D2D1_DASH_STYLE.D2D1_DASH_STYLE_DASH_DOT
            Case GraphicsDashStyle.DashDotDot
                ssprops.dashStyle = D2D1_DASH_STYLE.D2D1_DASH_STYLE_DASH_DOT_DOT
            Case GraphicsDashStyle.Dot
                ssprops.dashStyle = D2D1_DASH_STYLE.D2D1_DASH_STYLE_DOT
            Case Else
                ssprops.dashStyle = D2D1_DASH_STYLE.D2D1_DASH_STYLE_SOLID
        End Select

        ' A DashCap with no matching case leaves dashCap at the structure's default value.
        Select Case props.DashCap
            Case GraphicsDashCap.Flat
                ssprops.dashCap = D2D1_CAP_STYLE.D2D1_CAP_STYLE_FLAT
            Case GraphicsDashCap.Round
                ssprops.dashCap = D2D1_CAP_STYLE.D2D1_CAP_STYLE_ROUND
            Case GraphicsDashCap.Square
                ssprops.dashCap = D2D1_CAP_STYLE.D2D1_CAP_STYLE_SQUARE
            Case GraphicsDashCap.Triangle
                ssprops.dashCap = D2D1_CAP_STYLE.D2D1_CAP_STYLE_TRIANGLE
        End Select

        'default values
        ssprops.startCap = D2D1_CAP_STYLE.D2D1_CAP_STYLE_SQUARE
        ssprops.endCap = D2D1_CAP_STYLE.D2D1_CAP_STYLE_SQUARE
        ssprops.lineJoin = D2D1_LINE_JOIN.D2D1_LINE_JOIN_MITER
        ssprops.miterLimit = 10.0F

        Dim strokeStyle As ID2D1StrokeStyle = Nothing
        ' The null dash array and a count of 0 mean only the predefined dash styles are available;
        ' custom dash patterns are not passed through.
        Marshal.ThrowExceptionForHR(m_Factory.CreateStrokeStyle(ssprops, _
                                                                IntPtr.Zero, _
                                                                0, _
                                                                strokeStyle))
        Return New D2D1StrokeStyle(strokeStyle)
    End Function

    Public Overrides Function CreateEffect(ByVal props As GraphicsEffectProperties) As GraphicsEffectResource
        ' Any failure in effect creation is logged and turns into a Nothing result, as does an
        ' unlisted effect type.
        Try
            Select Case props.Type
                Case GraphicsEffectType.GaussianBlur
                    Dim effect As ID2D1Effect = Nothing
                    'BlurEffect
                    Marshal.ThrowExceptionForHR(m_D2Context.CreateEffect(New Guid("1FEB6D69-2FE6-4AC9-8C58-1D7F93E7A6A5"), effect))

                    ' Four bytes is enough for either one Single or one Int32, so the same buffer
                    ' carries the float value and then the integer 1.
                    Dim res As IntPtr = Marshal.AllocCoTaskMem(4)
                    Marshal.Copy(New Single() {props.BlurAmount}, 0, res, 1)
                    ' SetValue takes the value from the buffer at call time, which is why the
                    ' buffer can be overwritten for the next property.
                    effect.SetValue(0, D2D1_PROPERTY_TYPE.D2D1_PROPERTY_TYPE_FLOAT, res, 4)
                    Marshal.WriteInt32(res, 1)
                    effect.SetValue(2, D2D1_PROPERTY_TYPE.D2D1_PROPERTY_TYPE_INT32, res, 4)
                    ' Freed right after the last SetValue. An exception before this line skips the
                    ' free and goes to the Catch below.
                    Marshal.FreeCoTaskMem(res)
                    Return New D2D1Effect(Me, effect, props)
                Case GraphicsEffectType.Shadow
                    Dim effect As ID2D1Effect = Nothing
                    'ShadowEffect
                    Marshal.ThrowExceptionForHR(m_D2Context.CreateEffect(New Guid("C67EA361-1863-4E69-89DB-695D3E9A5B6B"), effect))

                    ' Sixteen bytes holds four Singles. The blur amount is written first, then
                    ' overwritten by the color in R, G, B, A order for the vector property.
                    Dim res As IntPtr = Marshal.AllocCoTaskMem(16)
                    Marshal.Copy(New Single() {props.BlurAmount}, 0, res, 1)
                    effect.SetValue(0, D2D1_PROPERTY_TYPE.D2D1_PROPERTY_TYPE_FLOAT, res, 4)
                    Marshal.Copy(New Single() {props.Color.R, props.Color.G, props.Color.B, props.Color.A}, 0, res, 4)
                    effect.SetValue(1, D2D1_PROPERTY_TYPE.D2D1_PROPERTY_TYPE_VECTOR4, res, 16)
                    Marshal.FreeCoTaskMem(res)
                    Return New D2D1Effect(Me, effect, props)
                Case GraphicsEffectType.Affine2DTransform
                    Dim effect As ID2D1Effect = Nothing
                    Marshal.ThrowExceptionForHR(m_D2Context.CreateEffect(New Guid("6AA97485-6354-4CFC-908C-E4A74F62C96C"), effect))
                    Return New D2D1Effect(Me, effect, props)

                ' These three effect types all map to the same effect class id, so they are
                ' distinguished only by the props stored in D2D1Effect.
                Case GraphicsEffectType.Crop, _
                     GraphicsEffectType.GrayScale, _
                     GraphicsEffectType.ColorMatrix
                    Dim effect As ID2D1Effect = Nothing
                    Marshal.ThrowExceptionForHR(m_D2Context.CreateEffect(New Guid("E8467B04-EC61-4B8A-B5DE-D4D73DEBEA5A"), effect))
                    Return New D2D1Effect(Me, effect, props)

                Case GraphicsEffectType.Tile
                    Dim effect As ID2D1Effect = Nothing
                    Marshal.ThrowExceptionForHR(m_D2Context.CreateEffect(New Guid("48FC9F51-F6AC-48F1-8B58-3B28AC46F76D"), effect))
                    Return New D2D1Effect(Me, effect, props)

                Case Else

            End Select
        Catch ex As Exception
            GraphicsEngine.GraphicsLogging.WriteError(ex, "CreateEffect")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Creates the same effect class as the Affine2DTransform case, but returns the raw COM
    ''' interface without a D2D1Effect wrapper or error logging, so failures throw to the caller.
    ''' </summary>
    Public Function Create2DAffineTransformEffect() As ID2D1Effect
        Dim effect As ID2D1Effect = Nothing
        Marshal.ThrowExceptionForHR(m_D2Context.CreateEffect(New Guid("6AA97485-6354-4CFC-908C-E4A74F62C96C"), effect))
        Return effect
    End Function

    Public Overrides Function CreateBitmap(ByVal s As GraphicsEngine.GraphicsSurface) As GraphicsEngine.GraphicsBitmapResource
        Dim surface As D2D1Surface = CType(s, D2D1Surface)
        ' Wraps an existing surface with no filename. The surface must be a D2D1Surface or the
        ' cast throws.
        Return New D2D1Bitmap(s.Size, Nothing, surface, False)
    End Function

    Public Overrides Function CreateEffectsSurface(ByVal s As GraphicsEngine.GraphicsSurface) As GraphicsEngine.GraphicsEffectSurface
        Dim surface As D2D1Surface = CType(s, D2D1Surface)
        Dim rect As New GraphicsRectangleF(0, 0, surface.Size.Width, surface.Size.Height)
        ' Exposes the surface's bitmap as a Direct2D image covering the whole surface, from (0,0)
        ' to its width and height, as the input to the effects surface.
        Return New D2D1EffectSurface(m_Context, CType(surface.Bitmap, ID2D1Image), rect, False)
    End Function

    Public Overrides Function GetFontFamilyNames() As String()
        If m_FontFamilyCache Is Nothing Then
            Dim fontNames As New List(Of String)()
            Dim fonts As IDWriteFontCollection = Nothing
            ' Passing True asks DirectWrite to check for newly installed fonts before returning
            ' the system collection.
            Marshal.ThrowExceptionForHR(m_DWFactory.GetSystemFontCollection(fonts, True))

            Try
                For i As Integer = 0 To fonts.GetFontFamilyCount() - 1
                    Dim fontFamily As IDWriteFontFamily = Nothing
                    ' Families and name sets whose calls return a nonzero HRESULT are skipped
                    ' silently rather than failing the whole list.
                    If fonts.GetFontFamily(CUInt(i), fontFamily) = 0 Then
                        Try
                            Dim localizedName As IDWriteLocalizedStrings = Nothing
                            If fontFamily.GetFamilyNames(localizedName) = 0 Then
                                Try
                                    Dim names As String() = DWriteFontHelper.GetNames(localizedName)
                                    fontNames.AddRange(names)
                                Finally
                                    Marshal.ReleaseComObject(localizedName)
                                End Try
                            End If
                        Finally
                            Marshal.ReleaseComObject(fontFamily)
                        End Try
                    End If
                Next
            Finally
                Marshal.ReleaseComObject(fonts)
            End Try

            ' Sorted once before caching, so every caller gets the names in order.
            fontNames.Sort()

            ' Every later call returns this same array instance, so a caller that modifies it
            ' changes what every other caller sees.
            m_FontFamilyCache = fontNames.ToArray()
        End If

        Return m_FontFamilyCache
    End Function

    Public Overrides Function CreateTextVertex(ByVal props As GraphicsTextPropertiesBase, ByVal text As String) As GraphicsVertexDescription
        ' Text is laid out at twice the requested font size and box size, and the resulting
        ' coordinates are divided back by the doubled width and height below.
        Dim scale As Single = 2
        Dim textFormat As IDWriteTextFormat = D2D1Text.CreateTextFormat(Me, props, props.FontSize * scale)
        ' The text format and layout are each wrapped in a COMWrapper for the length of their
        ' Using blocks.
        Using New COMWrapper(textFormat)

            Dim underline As DWRITE_TEXT_DECORATION_FORMAT = New DWRITE_TEXT_DECORATION_FORMAT()
            Dim strike As DWRITE_TEXT_DECORATION_FORMAT = New DWRITE_TEXT_DECORATION_FORMAT()
            D2D1Text.CreateDecorations(props, underline, strike)
            Dim renderer As DWriteTextRenderer3D = New DWriteTextRenderer3D(m_Factory, m_D2Context, underline, strike)

            Dim textLayout As IDWriteTextLayout = Nothing
            Dim w As Single = props.Width * scale
            Dim h As Single = props.Height * scale
            Marshal.ThrowExceptionForHR(m_DWFactory.CreateTextLayout(text, _
                                                                     CUInt(text.Length), _
                                                                     textFormat, _
                                                                     w, _
                                                                     h, _
                                                                     textLayout))


            Using New COMWrapper(textLayout)

                renderer.SetLayout(textLayout)
                ' Drawing the layout with the 3D renderer collects triangle vertices rather than
                ' rendering pixels; renderer.Vertex reads them back afterward.
                Marshal.ThrowExceptionForHR(textLayout.Draw(IntPtr.Zero, _
                                                            renderer, _
                                                            0, _
                                                            0))

                'calculate depth
                Dim depth As Single = props.Depth
                ' A depth of 0 becomes 1, and a width of 0 becomes 1 so the divisions below stay
                ' finite. The layout was already created with the original width.
                If depth = 0 Then
                    depth = 1
                End If
                If w = 0 Then
                    w = 1
                End If

                Dim vertexs As GraphicsVertex() = renderer.Vertex
                ' Text that produced no geometry, such as an empty string, returns Nothing instead
                ' of an empty description.
                If vertexs.Length = 0 Then
                    Return Nothing
                End If

                Dim last As GraphicsVector = GraphicsVector.Zero
                For i As Integer = 0 To vertexs.Length - 1
                    Dim v As GraphicsVector = vertexs(i).Position

                    ' Vertices form a triangle list, so the normal of each triangle's first vertex
                    ' decides the texture mapping for all three of its vertices.
                    If i Mod 3 = 0 Then
                        last = vertexs(i).Normal
                    End If

                    ' A zero Z normal marks a side wall. The axis the normal points along is
                    ' replaced by depth, so the texture stretches across the wall's thickness.
                    ' Front and back faces map x/w and y/h directly.
                    If last.Z = 0 Then
                        If Math.Abs(last.Y) > Math.Abs(last.X) Then
                            v.X /= w
                            ' Example: on a top or bottom wall with h = 100, depth = 1 and Z = 10,
                            ' v = (10/2) * (1/100) = 0.05.
                            v.Y = (v.Z / 2) * (depth / h)
                        Else
                            v.Y /= h
                            v.X = (v.Z / 2) * (depth / w)
                        End If
                    Else
                        v.X /= w
                        v.Y /= h
                    End If


                    vertexs(i).Texture = New GraphicsVector2(v.X, v.Y)


                    ' Starts again from the untouched position and maps it into the -1..1 range
                    ' with Y flipped. Example: w = 200, h = 100 and point (50, 25) give X = 2*0.25
                    ' - 1 = -0.5 and Y = -(2*0.25 - 1) = 0.5.
                    v = vertexs(i).Position
                    v.X /= w
                    v.Y /= h
                    v.X *= 2
                    v.X -= 1
                    v.Y *= 2
                    v.Y -= 1
                    v.Y = -v.Y
                    vertexs(i).Position = v

                Next

                Return New GraphicsVertexDescription(vertexs, True, GraphicsVertexType.Simple)

            End Using

        End Using
    End Function

    Public Overrides Function CreateShape(ByVal props As GraphicsEngine.GraphicsShapeProperties) As GraphicsEngine.GraphicsShapeResource
        Dim pathGeometry As ID2D1PathGeometry = Nothing
        Marshal.ThrowExceptionForHR(m_Factory.CreatePathGeometry(pathGeometry))
        Dim sink As ID2D1GeometrySink = Nothing
        ' If Open fails, the empty geometry is still wrapped and returned.
        If pathGeometry.Open(sink) = 0 Then
            Try
                ' Points become one closed, filled polygon: a figure starts at the first point and
                ' a line is added to each later point. With no points, the geometry stays empty.
                If props.Points IsNot Nothing AndAlso props.Points.Length > 0 Then
                    Dim point As D2D1_POINT_2F
                    point.x = props.Points(0).X
                    point.y = props.Points(0).Y
                    sink.BeginFigure(point, D2D1_FIGURE_BEGIN.D2D1_FIGURE_BEGIN_FILLED)
                    For i As Integer = 1 To props.Points.Length - 1
                        point.x = props.Points(i).X
                        point.y = props.Points(i).Y
                        sink.AddLine(point)
                    Next
                    sink.EndFigure(D2D1_FIGURE_END.D2D1_FIGURE_END_CLOSED)
                End If
            Finally
                ' The sink is always closed, even if adding a figure throws, so the geometry is
                ' finalized before it is wrapped.
                sink.Close()
                Marshal.ReleaseComObject(sink)
            End Try
        End If

        Return New D2D1Shape(props, pathGeometry)
    End Function

    ''' <summary>
    ''' Font descriptions built by DWriteFontHelper on the first GetFonts call and reused afterward.
    ''' </summary>
    Private m_FontCache As GraphicsFont()

    Public Overrides Function GetFonts() As GraphicsFont()
        If m_FontCache Is Nothing Then
            m_FontCache = DWriteFontHelper.GetFonts(m_DWFactory)
        End If

        Return m_FontCache
    End Function

End Class
