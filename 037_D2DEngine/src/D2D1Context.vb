' Direct2D drawing backend built on a Direct3D 11 context: each shape, text, bitmap and effect
' request arrives as an engine-neutral properties object, its resources are resolved to Direct2D
' wrappers, and the call is forwarded to one shared device context. Callers must call BeginRender
' before drawing, which binds the surface's bitmap as the target and opens a draw batch, and
' EndRender afterwards, which closes the batch. The surface passed to BeginRender is also kept so
' DrawBitmap can turn normalized destination coordinates into pixels. Brushes are resized to each
' shape's extent before use.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports GraphicsEngine
Imports SlimDX
Imports SlimDX.Direct2D
Imports SlimDX.Direct3D11
Imports SlimDX.Windows

''' <summary>
''' DirectX 2D Rendering Engine
''' </summary>
Public Class D2D1Context
    Inherits D3D11Context
    ''' <summary>
    ''' Shared device context that every draw call goes through; it is handed in by the constructor
    ''' and never created here.
    ''' </summary>
    Private m_D2Context As ID2D1DeviceContext
    ''' <summary>
    ''' Surface from the latest BeginRender call. DrawBitmap reads its size, so it must be set
    ''' before any bitmap is drawn.
    ''' </summary>
    Private m_RenderTarget As GraphicsSurface

    ''' <summary>
    ''' Sampling mode for DrawBitmap. It stays linear unless the constructor finds both conditions
    ''' for the cubic upgrade.
    ''' </summary>
    Private m_InterpolationMode As D2D1_INTERPOLATION_MODE = D2D1_INTERPOLATION_MODE.D2D1_INTERPOLATION_MODE_LINEAR

    ''' <summary>
    ''' The high quality cubic mode is chosen only when Windows 10 or later is detected and the
    ''' device Quality is exactly 100. Any other value keeps linear sampling.
    ''' </summary>
    Sub New(d As D3D11Device, c2 As ID2D1DeviceContext)
        MyBase.New(d)
        m_D2Context = c2

        If UIGraphicsHelper.IsWindows10OrHigher Then
            GraphicsLogging.WriteInfo("Using Windows 10 Feature Mode", "D2DContext")
            If d.Quality = 100 Then
                m_InterpolationMode = D2D1_INTERPOLATION_MODE.D2D1_INTERPOLATION_MODE_HIGH_QUALITY_CUBIC
                GraphicsLogging.WriteInfo("High Quality Scaling Enabled", "D2DContext")
            End If
        End If
    End Sub
    ''' <summary>
    ''' The cast fails with InvalidCastException if the surface is not a D2D1Surface. Drawing calls
    ''' made before this one have no open batch to draw into.
    ''' </summary>
    Public Overrides Sub BeginRender(s As GraphicsSurface)
        m_RenderTarget = s
        Dim s2 As D2D1Surface = DirectCast(s, D2D1Surface)
        m_D2Context.SetTarget(s2.Bitmap)
        m_D2Context.BeginDraw()
    End Sub
    ''' <summary>
    ''' The two tag values from EndDraw are received and then discarded. A non-zero HRESULT is only
    ''' logged as hex, not thrown, so the caller carries on after a failed frame.
    ''' </summary>
    Public Overrides Sub EndRender()
        Dim h As UInt64 = Nothing
        Dim b2 As UInt64 = Nothing
        Dim hr As Integer = m_D2Context.EndDraw(h, b2)
        If hr <> 0 Then
            GraphicsLogging.WriteError(New Exception("EndDraw: " & Hex(hr)), "EndRender")
        End If
    End Sub
    Public Overrides Sub DrawText(t As GraphicsText, x As Single, y As Single)
        DirectCast(t, D2D1Text).Draw(x, y)
    End Sub
    ''' <summary>
    ''' The source rectangle spans the whole mask from (0,0). The destination runs from (0,0) to
    ''' dst's Right and Bottom, so dst's Left and Top only change how far it reaches. Direct2D
    ''' requires aliased antialiasing for FillOpacityMask, so the mode is switched around the call
    ''' and then set to per-primitive, not back to any earlier mode.
    ''' </summary>
    Public Sub FillOpacityMask(mask As D2D1Bitmap, brush As D2D1Brush, dst As GraphicsRectangleF)
        Dim src As D2D1_RECT_F = Nothing
        src.right = mask.Size.Width
        src.bottom = mask.Size.Height

        Dim dst2 As D2D1_RECT_F = Nothing
        dst2.right = dst.Right
        dst2.bottom = dst.Bottom

        m_D2Context.SetAntialiasMode(D2D1_ANTIALIAS_MODE.D2D1_ANTIALIAS_MODE_ALIASED)
        m_D2Context.FillOpacityMask(mask.Bitmap, brush.Brush, D2D1_OPACITY_MASK_CONTENT.D2D1_OPACITY_MASK_CONTENT_GRAPHICS, dst2, src)
        m_D2Context.SetAntialiasMode(D2D1_ANTIALIAS_MODE.D2D1_ANTIALIAS_MODE_PER_PRIMITIVE)
    End Sub
    ''' <summary>
    ''' Returns without drawing if the brush or stroke style resolves to Nothing. The brush is sized
    ''' to the rectangle's width and height at origin (0,0), not at the rectangle's position. The
    ''' square corner style draws the plain rectangle and ignores the radius.
    ''' </summary>
    Public Overrides Sub DrawRectangle(props As GraphicsRectangleProperties)
        Dim brush0 As D2D1Brush = DirectCast(props.Brush.GetResource(), D2D1Brush)
        If brush0 Is Nothing Then Return

        Dim strokeStyle As D2D1StrokeStyle = DirectCast(props.StrokeStyle.GetResource(), D2D1StrokeStyle)
        If strokeStyle Is Nothing Then Return

        Dim roundedRect As New D2D1_ROUNDED_RECT

        roundedRect.rect.top = props.Rectangle.Top
        roundedRect.rect.left = props.Rectangle.Left
        roundedRect.rect.right = props.Rectangle.Right
        roundedRect.rect.bottom = props.Rectangle.Bottom
        roundedRect.radiusX = props.Radius.X
        roundedRect.radiusY = props.Radius.Y

        brush0.Resize(0, 0, props.Rectangle.Width, props.Rectangle.Height)

        If props.CornerStyle = GraphicsCornerStyle.Square Then
            m_D2Context.DrawRectangle(roundedRect.rect, brush0.Brush, props.StrokeWidth, strokeStyle.StrokeStyle)
        Else
            m_D2Context.DrawRoundedRectangle(roundedRect, brush0.Brush, props.StrokeWidth, strokeStyle.StrokeStyle)
        End If
    End Sub
    ''' <summary>
    ''' Draws the shape.
    ''' </summary>
    ''' <param name="props">The props.</param>
    Public Overrides Sub DrawFillShape(props As GraphicsDrawShapeProperties)
        ' The shape's resource must resolve to a D2D1Shape; fill brush, stroke brush and stroke
        ' style are optional and stay Nothing when absent.
        Dim shape As D2D1Shape = DirectCast(props.Shape.GetResource(), D2D1Shape)
        If shape Is Nothing Then Return

        Dim fillBrush As D2D1Brush = Nothing
        If props.FillBrush IsNot Nothing Then
            fillBrush = CType(props.FillBrush.GetResource(), D2D1Brush)
        End If
        Dim strokeBrush As D2D1Brush = Nothing
        If props.StrokeBrush IsNot Nothing Then
            strokeBrush = CType(props.StrokeBrush.GetResource(), D2D1Brush)
        End If
        Dim strokeStyle As D2D1StrokeStyle = Nothing
        If props.StrokeStyle IsNot Nothing Then
            strokeStyle = CType(props.StrokeStyle.GetResource(), D2D1StrokeStyle)
        End If


        'This will scale the shape (slow but accurate)
        Dim cacheBounds As D2D1_RECT_F = Nothing
        Dim g As ID2D1Geometry = shape.Geometry
        Dim gTransform As ID2D1TransformedGeometry = Nothing

        ' Nothing at all is drawn if GetBounds fails. When a stroke applies, the geometry is
        ' shrunk by the ratio of its stroke-widened bounds to its plain bounds and moved by the
        ' negated widened origin. For example, plain bounds (0,0)-(100,50) widened to
        ' (-5,-5)-(105,55) give ratios 1.1 and 1.2, so the scale is about 0.909 by 0.833 and the
        ' shift is +5,+5.
        If shape.Geometry.GetBounds(IntPtr.Zero, cacheBounds) = 0 Then
            If strokeStyle IsNot Nothing AndAlso props.StrokeWidth > 0 Then
                Dim renderBounds As D2D1_RECT_F = Nothing
                If shape.Geometry.GetWidenedBounds(props.StrokeWidth, strokeStyle.StrokeStyle, IntPtr.Zero, 1, renderBounds) = 0 Then
                    Dim cacheWidth As Single = (cacheBounds.right - cacheBounds.left)
                    Dim cacheHeight As Single = (cacheBounds.bottom - cacheBounds.top)
                    Dim renderWidth As Single = (renderBounds.right - renderBounds.left)
                    Dim renderHeight As Single = (renderBounds.bottom - renderBounds.top)

                    Dim measureRatioX As Single = renderWidth / cacheWidth
                    Dim measureRatioY As Single = renderHeight / cacheHeight

                    If measureRatioX <> 1.0F Or measureRatioY <> 1.0F Then
                        Dim d2dx As D2D1Device = DirectCast(m_Device, D2D1Device)
                        Dim matrix0 As New D2D1_MATRIX_3X2_F
                        matrix0._11 = 1 / measureRatioX
                        matrix0._22 = 1 / measureRatioY
                        matrix0._31 = -renderBounds.left
                        matrix0._32 = -renderBounds.top
                        ' On success the transformed geometry replaces the original for drawing,
                        ' and cacheBounds is re-read from it so both brushes are sized to the
                        ' shape as actually drawn.
                        If d2dx.Factory.CreateTransformedGeometry(shape.Geometry, matrix0, gTransform) = 0 Then 'Scale and Translate
                            g = gTransform
                            gTransform.GetBounds(IntPtr.Zero, cacheBounds)
                        End If
                    End If
                End If
            End If

            If fillBrush IsNot Nothing Then
                fillBrush.Resize(cacheBounds.left, cacheBounds.top, cacheBounds.right - cacheBounds.left, cacheBounds.bottom - cacheBounds.top)
                m_D2Context.FillGeometry(g, fillBrush.Brush, IntPtr.Zero)
            End If

            ' A stroke needs a positive width plus both a stroke brush and a stroke style; a fill
            ' needs only a fill brush, so a shape can be filled, stroked, both or neither.
            If props.StrokeWidth > 0 AndAlso strokeBrush IsNot Nothing AndAlso strokeStyle IsNot Nothing Then
                strokeBrush.Resize(cacheBounds.left, cacheBounds.top, cacheBounds.right - cacheBounds.left, cacheBounds.bottom - cacheBounds.top)
                m_D2Context.DrawGeometry(g, strokeBrush.Brush, props.StrokeWidth, strokeStyle.StrokeStyle)
            End If

            ' The transformed geometry is a COM object created in this call, so it is released
            ' here once both draws are done.
            If gTransform IsNot Nothing Then
                Marshal.ReleaseComObject(gTransform)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills the rectangle.
    ''' </summary>
    ''' <param name="props">The props.</param>
    Public Overrides Sub FillRectangle(props As GraphicsRectangleProperties)
        Dim fillBrush As D2D1Brush = DirectCast(props.Brush.GetResource(), D2D1Brush)
        If fillBrush Is Nothing Then Return
        FillRectangleInternal(fillBrush, props)
    End Sub
    ''' <summary>
    ''' Filling always uses the rounded form, so a zero radius gives square corners. As in
    ''' DrawRectangle, the brush is sized from the origin to the rectangle's width and height.
    ''' </summary>
    Friend Sub FillRectangleInternal(b As D2D1Brush, props As GraphicsRectangleProperties)
        Dim rx As New D2D1_ROUNDED_RECT

        rx.rect.top = props.Rectangle.Top
        rx.rect.left = props.Rectangle.Left
        rx.rect.right = props.Rectangle.Right
        rx.rect.bottom = props.Rectangle.Bottom
        rx.radiusX = props.Radius.X
        rx.radiusY = props.Radius.Y

        b.Resize(0, 0, props.Rectangle.Width, props.Rectangle.Height)

        m_D2Context.FillRoundedRectangle(rx, b.Brush)
    End Sub
    ''' <summary>
    ''' Draws the line.
    ''' </summary>
    ''' <param name="props">The props.</param>
    Public Overrides Sub DrawLine(props As GraphicsLineProperties)
        ' Both the brush and the stroke style must resolve to a resource, otherwise the line is
        ' skipped silently. The brush is not resized for lines.
        Dim brush0 As D2D1Brush = DirectCast(props.Brush.GetResource(), D2D1Brush)
        If brush0 Is Nothing Then Return
        Dim strokeStyle As D2D1StrokeStyle = DirectCast(props.StrokeStyle.GetResource(), D2D1StrokeStyle)
        If strokeStyle Is Nothing Then Return
        Dim point0 As New D2D1_POINT_2F
        point0.x = props.Point0.X
        point0.y = props.Point0.Y
        Dim point1 As New D2D1_POINT_2F
        point1.x = props.Point1.X
        point1.y = props.Point1.Y
        m_D2Context.DrawLine(point0, point1, brush0.Brush, props.StrokeWidth, strokeStyle.StrokeStyle)
    End Sub
    ''' <summary>
    ''' Draws the ellipse.
    ''' </summary>
    ''' <param name="props">The props.</param>
    Public Overrides Sub DrawEllipse(props As GraphicsEllipseProperties)
        Dim brush0 As D2D1Brush = DirectCast(props.Brush.GetResource(), D2D1Brush)
        If brush0 Is Nothing Then Return
        Dim strokeStyle As D2D1StrokeStyle = DirectCast(props.StrokeStyle.GetResource(), D2D1StrokeStyle)
        If strokeStyle Is Nothing Then Return
        Dim ellipse As New D2D1_ELLIPSE
        ellipse.point.x = props.Point.X
        ellipse.point.y = props.Point.Y
        ellipse.radiusX = props.Radius.X
        ellipse.radiusY = props.Radius.Y

        ' The brush extent is twice the center point, not derived from the radii. For example, a
        ' center of (50,30) gives a 100 by 60 brush area from the origin.
        brush0.Resize(0, 0, props.Point.X * 2, props.Point.Y * 2)

        m_D2Context.DrawEllipse(ellipse, brush0.Brush, props.StrokeWidth, strokeStyle.StrokeStyle)
    End Sub
    ''' <summary>
    ''' Fills the ellipse.
    ''' </summary>
    ''' <param name="props">The props.</param>
    Public Overrides Sub FillEllipse(props As GraphicsEllipseProperties)
        Dim brush0 As D2D1Brush = DirectCast(props.Brush.GetResource(), D2D1Brush)
        If brush0 Is Nothing Then Return
        Dim ellipse As New D2D1_ELLIPSE
        ellipse.point.x = props.Point.X
        ellipse.point.y = props.Point.Y
        ellipse.radiusX = props.Radius.X
        ellipse.radiusY = props.Radius.Y

        brush0.Resize(0, 0, props.Point.X * 2,
                            props.Point.Y * 2)

        m_D2Context.FillEllipse(ellipse, brush0.Brush)
    End Sub
    ''' <summary>
    ''' Draws the bitmap.
    ''' </summary>
    ''' <param name="props">The props.</param>
    Public Overrides Sub DrawBitmap(props As GraphicsBitmapProperties)
        ' Source and Destination are fractions of the bitmap and of the current target. For
        ' example, a Source Left of 0.5 on a 200-pixel-wide bitmap starts at 100, and a
        ' Destination Right of 1 reaches the target's full width. A bitmap that is not a
        ' D2D1Bitmap throws on the cast; Nothing is skipped.
        Dim b As D2D1Bitmap = CType(props.Bitmap, D2D1Bitmap)
        If b IsNot Nothing Then
            Dim srcRect As New D2D1_RECT_F
            srcRect.top = props.Source.Top * b.Size.Height
            srcRect.left = props.Source.Left * b.Size.Width
            srcRect.bottom = props.Source.Bottom * b.Size.Height
            srcRect.right = props.Source.Right * b.Size.Width

            Dim destRect As New D2D1_RECT_F
            destRect.top = props.Destination.Top * m_RenderTarget.Size.Height
            destRect.left = props.Destination.Left * m_RenderTarget.Size.Width
            destRect.bottom = props.Destination.Bottom * m_RenderTarget.Size.Height
            destRect.right = props.Destination.Right * m_RenderTarget.Size.Width

            m_D2Context.DrawBitmap(b.Bitmap, destRect, props.Opacity, m_InterpolationMode, srcRect, IntPtr.Zero)
        End If
    End Sub
    ''' <summary>
    ''' The image is drawn at the negated origin of its local bounds, so bounds starting at X = -20
    ''' are drawn at 20 and their top-left lands at the target origin. Source-copy replaces the
    ''' destination pixels, alpha included, instead of blending, and sampling here is always linear.
    ''' </summary>
    Public Overrides Sub DrawEffect(props As GraphicsDrawEffectProperties)
        Dim surface As D2D1EffectSurface = DirectCast(props.Surface, D2D1EffectSurface)
        If surface Is Nothing Then Return
        Dim t As GraphicsRectangleF = surface.GetRectangle()
        Dim pt As New D2D1_POINT_2F
        pt.x = -t.X
        pt.y = -t.Y
        m_D2Context.DrawImage(surface.Image, pt, IntPtr.Zero, D2D1_INTERPOLATION_MODE.D2D1_INTERPOLATION_MODE_LINEAR, D2D1_COMPOSITE_MODE.D2D1_COMPOSITE_MODE_SOURCE_COPY)
    End Sub
    ''' <summary>
    ''' Converts the image's local bounds from left/top/right/bottom to position plus width and
    ''' height; the bounds come from the shared context, so they follow its current settings.
    ''' </summary>
    Public Function GetRectangle(i As ID2D1Image) As GraphicsRectangleF
        Dim r As D2D1_RECT_F = Nothing
        m_D2Context.GetImageLocalBounds(i, r)
        Return New GraphicsRectangleF(r.left, r.top, r.right - r.left, r.bottom - r.top)
    End Function
End Class
