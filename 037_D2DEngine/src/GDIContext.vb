' Draws engine primitives onto System.Drawing bitmaps for the GDI backend. BeginCompose or
' BeginRender binds m_Graphics to a surface bitmap and records that surface in m_RenderTarget. The
' draw methods all render through that shared Graphics, and EndCompose or EndRender disposes it,
' so draws must fall between a Begin and its End. Compose clears to transparent with
' speed-oriented settings, while render keeps the existing pixels and turns on anti-aliasing.
' Engine brushes become short-lived GDI brushes on each call, while opacity attributes are cached
' for the context's lifetime.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports GraphicsEngine

Public Class GDIContext

    Inherits GraphicsContext

    ''' <summary>
    ''' Graphics opened by the last Begin call; the matching End call disposes it, but the reference
    ''' stays until the next Begin replaces it.
    ''' </summary>
    Private m_Graphics As Graphics
    ''' <summary>
    ''' Surface whose bitmap m_Graphics draws on; DrawBitmap reads its size to turn fractional
    ''' destination rectangles into pixels.
    ''' </summary>
    Private m_RenderTarget As GDISurface
    ''' <summary>
    ''' ImageAttributes keyed by exact opacity value, filled by GetOpacityAttributes and disposed in
    ''' DisposeInternal.
    ''' </summary>
    Private m_OpacityAttributes As New Dictionary(Of Single, ImageAttributes)

    ''' <summary>
    ''' Takes the render target's surface and clears it fully to transparent, so composed layers
    ''' start empty.
    ''' </summary>
    Public Overrides Sub BeginCompose(ByVal rt As GraphicsRenderTarget)
        m_RenderTarget = DirectCast(rt.Surface, GDISurface)
        m_Graphics = Graphics.FromImage(m_RenderTarget.Bitmap)
        m_Graphics.CompositingQuality = CompositingQuality.HighSpeed
        m_Graphics.SmoothingMode = SmoothingMode.HighSpeed
        m_Graphics.Clear(Color.Transparent)
    End Sub

    ''' <summary>
    ''' Unlike BeginCompose, the surface is not cleared, so drawing lands on whatever it already
    ''' holds.
    ''' </summary>
    Public Overrides Sub BeginRender(ByVal s As GraphicsSurface)
        m_RenderTarget = DirectCast(s, GDISurface)
        m_Graphics = Graphics.FromImage(m_RenderTarget.Bitmap)
        m_Graphics.SmoothingMode = SmoothingMode.AntiAlias
        m_Graphics.CompositingQuality = CompositingQuality.HighQuality
    End Sub

    ''' <summary>
    ''' Works on its own short-lived Graphics, so it can be called on any GDI surface with or
    ''' without a Begin/End pair.
    ''' </summary>
    Public Overrides Sub Clear(ByVal s As GraphicsSurface, ByVal c As ColorF)
        Dim sf As GDISurface = DirectCast(s, GDISurface)
        Dim cx As Color = GDIHelper.ToColor(c)
        Using g As Graphics = Graphics.FromImage(sf.Bitmap)
            g.Clear(cx)
        End Using
    End Sub

    ''' <summary>
    ''' Copies the source at its own size to the destination's top-left, replacing the pixels there;
    ''' destination pixels outside that area are left as they were.
    ''' </summary>
    Public Overrides Sub CopySurface(ByVal src As GraphicsSurface, ByVal dst As GraphicsSurface)
        Dim dst_sf As GDISurface = DirectCast(dst, GDISurface)
        Dim src_sf As GDISurface = DirectCast(src, GDISurface)
        Using g As Graphics = Graphics.FromImage(dst_sf.Bitmap)
            ' With SourceCopy, even transparent source pixels overwrite the destination instead of
            ' blending over it.
            g.CompositingMode = CompositingMode.SourceCopy
            g.DrawImage(src_sf.Bitmap, Point.Empty)
        End Using
    End Sub

    ''' <summary>
    ''' The device creates the surface from the same properties, and the surface is then wrapped
    ''' with the requested quality and alpha type.
    ''' </summary>
    Public Overrides Function CreateRenderTarget(ByVal props As GraphicsRenderTargetProperties) As GraphicsRenderTarget
        Return New GDIRenderTarget(m_Device.CreateSurface(GraphicsSurfaceProperties.Create(props)), props.Quality, props.AlphaType)
    End Function

    ''' <summary>
    ''' Source is a fraction of the bitmap and Destination a fraction of the current surface.
    ''' Example: Source (0.5, 0, 0.5, 1) on a 200x100 bitmap picks pixels (100, 0, 100, 100), and
    ''' Destination (0, 0, 1, 1) on an 800x600 surface stretches them over all 800x600.
    ''' </summary>
    Public Overrides Sub DrawBitmap(ByVal props As GraphicsBitmapProperties)
        Dim bmp As GDIBitmap = DirectCast(props.Bitmap, GDIBitmap)
        If bmp IsNot Nothing Then
            Dim rx As RectangleF
            Dim rd As RectangleF
            rx = New RectangleF(props.Source.X * bmp.Size.Width, props.Source.Y * bmp.Size.Height, props.Source.Width * bmp.Size.Width, props.Source.Height * bmp.Size.Height)
            rd = New RectangleF(props.Destination.X * m_RenderTarget.Size.Width, props.Destination.Y * m_RenderTarget.Size.Height, props.Destination.Width * m_RenderTarget.Size.Width, props.Destination.Height * m_RenderTarget.Size.Height)
            m_Graphics.DrawImage(bmp.Bitmap, rd, rx, GraphicsUnit.Pixel)
        End If
    End Sub

    ''' <summary>
    ''' Draws the effect's surface bitmap at the negated origin of its rectangle; GDIEffectSurface
    ''' reports origin (0, 0), so the bitmap lands at the top-left unscaled.
    ''' </summary>
    Public Overrides Sub DrawEffect(ByVal props As GraphicsDrawEffectProperties)
        Dim src As GDIEffectSurface = DirectCast(props.Surface, GDIEffectSurface)
        If src IsNot Nothing Then
            Dim sf As GDISurface = DirectCast(src.Surface, GDISurface)
            If sf IsNot Nothing Then
                Dim r As GraphicsRectangleF = src.GetRectangle
                Dim p As Point = New Point
                p.X = -r.X
                p.Y = -r.Y
                m_Graphics.DrawImage(sf.Bitmap, p)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Point is the centre and Radius holds the half-axes. Example: centre (50, 40) with radius
    ''' (10, 5) gives the box (40, 35, 20, 10), and the brush is sized to that box.
    ''' </summary>
    Public Overrides Sub DrawEllipse(ByVal props As GraphicsEllipseProperties)
        Dim b As GDIBrush = DirectCast(props.Brush.GetResource, GDIBrush)
        If b IsNot Nothing Then
            Dim r As RectangleF
            r = New RectangleF
            r.X = props.Point.X - props.Radius.X
            r.Y = props.Point.Y - props.Radius.Y
            r.Width = props.Radius.X * 2
            r.Height = props.Radius.Y * 2
            Using br As Brush = b.CreateBrush(r.Width, r.Height)
                Using p As Pen = New Pen(br, props.StrokeWidth)
                    m_Graphics.DrawEllipse(p, r)
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The brush is created at stroke-width by stroke-width size, not at the line's length.
    ''' </summary>
    Public Overrides Sub DrawLine(ByVal props As GraphicsLineProperties)
        Dim b As GDIBrush = DirectCast(props.Brush.GetResource, GDIBrush)
        If b IsNot Nothing Then
            Using br As Brush = b.CreateBrush(props.StrokeWidth, props.StrokeWidth)
                Using p As Pen = New Pen(br, props.StrokeWidth)
                    Dim p1 As PointF = New PointF(props.Point0.X, props.Point0.Y)
                    Dim p2 As PointF = New PointF(props.Point1.X, props.Point1.Y)
                    m_Graphics.DrawLine(p, p1, p2)
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Models in Stencil mode, and models with opacity at or below 0, draw nothing. Otherwise the
    ''' whole surface is scaled into the rectangle at Location with size Dimensions; opacity of
    ''' exactly 1 draws plainly, and any other value goes through a cached alpha-scaling color
    ''' matrix.
    ''' </summary>
    Public Overrides Sub DrawModel(ByVal props As GraphicsModelProperties)
        If props.MaskMode <> GraphicsMaskMode.Stencil Then
            Dim bmp As GDISurface = DirectCast(props.Surface, GDISurface)
            If bmp IsNot Nothing AndAlso props.Opacity > 0 Then
                Dim r1 As RectangleF = New RectangleF(0, 0, bmp.Size.Width, bmp.Size.Height)
                Dim r2 As Rectangle = New Rectangle(props.Location.X, props.Location.Y, props.Dimensions.X, props.Dimensions.Y)
                If props.Opacity = 1 Then
                    m_Graphics.DrawImage(bmp.Bitmap, r2, r1.X, r1.Y, r1.Width, r1.Height, GraphicsUnit.Pixel)
                Else
                    m_Graphics.DrawImage(bmp.Bitmap, r2, r1.X, r1.Y, r1.Width, r1.Height, GraphicsUnit.Pixel, GetOpacityAttributes(props.Opacity))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds an identity color matrix with alpha scaled by o, so each pixel's alpha is multiplied.
    ''' Example: o = 0.25 turns alpha 200 into 50. Each distinct Single value adds a cache entry
    ''' that stays until DisposeInternal.
    ''' </summary>
    Private Function GetOpacityAttributes(ByVal o As Single) As ImageAttributes
        If Not m_OpacityAttributes.ContainsKey(o) Then
            Dim cm As ColorMatrix = New ColorMatrix
            cm.Matrix00 = 1
            cm.Matrix11 = 1
            cm.Matrix22 = 1
            cm.Matrix33 = o
            cm.Matrix44 = 1
            Dim ia As ImageAttributes = New ImageAttributes
            ia.SetColorMatrix(cm)
            m_OpacityAttributes.Add(o, ia)
        End If
        Return m_OpacityAttributes.Item(o)
    End Function

    ''' <summary>
    ''' A positive radius on either axis switches to a rounded outline from GDIEX; otherwise a plain
    ''' rectangle is stroked.
    ''' </summary>
    Public Overrides Sub DrawRectangle(ByVal props As GraphicsRectangleProperties)
        Dim b As GDIBrush = DirectCast(props.Brush.GetResource, GDIBrush)
        If b IsNot Nothing Then
            Using br As Brush = b.CreateBrush(props.Rectangle.Width, props.Rectangle.Height)
                Using p As Pen = New Pen(br, props.StrokeWidth)
                    If props.Radius.X > 0 Or props.Radius.Y > 0 Then
                        GDIEX.DrawRoundedRectangle(m_Graphics, p, New RectangleF(props.Rectangle.X, props.Rectangle.Y, props.Rectangle.Width, props.Rectangle.Height), New PointF(props.Radius.X, props.Radius.Y))
                    Else
                        m_Graphics.DrawRectangle(p, props.Rectangle.X, props.Rectangle.Y, props.Rectangle.Width, props.Rectangle.Height)
                    End If
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The text becomes a path at (x, y), built from the family name with FontSize as the em size,
    ''' and it is bold when the weight is SemiBold or heavier. The fill is painted first and the
    ''' stroke drawn over it; a stroke brush alone draws nothing when StrokeThickness is 0 or less.
    ''' </summary>
    Public Overrides Sub DrawText(ByVal t As GraphicsText, ByVal x As Single, ByVal y As Single)
        Dim bf As GDIBrush = DirectCast(t.Properties.FillBrush.GetResource, GDIBrush)
        Dim bs As GDIBrush = DirectCast(t.Properties.StrokeBrush.GetResource, GDIBrush)
        If bf IsNot Nothing Or bs IsNot Nothing Then
            Dim font As FontStyle = System.Drawing.FontStyle.Regular
            If t.Properties.FontWeight >= GraphicsFontWeight.SemiBold Then font = FontStyle.Bold
            Using p As GraphicsPath = New GraphicsPath
                Using f As FontFamily = New FontFamily(t.Properties.FontFamily)
                    p.AddString(t.Text, f, font, t.Properties.FontSize, New PointF(x, y), Nothing)
                    If bf IsNot Nothing Then
                        Using b As Brush = bf.CreateBrush(1, 1)
                            m_Graphics.FillPath(b, p)
                        End Using
                    End If
                    If bs IsNot Nothing Then
                        Using b As Brush = bs.CreateBrush(1, 1)
                            If t.Properties.StrokeThickness > 0 Then
                                Using pn As Pen = New Pen(b, t.Properties.StrokeThickness)
                                    m_Graphics.DrawPath(pn, p)
                                End Using
                            End If
                        End Using
                    End If
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Ends the pairing started by BeginCompose; draw calls need a new Begin after this.
    ''' </summary>
    Public Overrides Sub EndCompose()
        m_Graphics.Dispose()
    End Sub

    Public Overrides Sub EndRender()
        m_Graphics.Dispose()
    End Sub

    ''' <summary>
    ''' Uses the same centre-and-radius geometry as DrawEllipse, but fills the shape instead of
    ''' stroking it.
    ''' </summary>
    Public Overrides Sub FillEllipse(props As GraphicsEllipseProperties)
        Dim bx As GDIBrush = DirectCast(props.Brush.GetResource, GDIBrush)
        If bx IsNot Nothing Then
            Dim r As RectangleF
            r = New RectangleF
            r.X = props.Point.X - props.Radius.X
            r.Y = props.Point.Y - props.Radius.Y
            r.Width = props.Radius.X * 2
            r.Height = props.Radius.Y * 2
            Using brush As Brush = bx.CreateBrush(r.Width, r.Height)
                m_Graphics.FillEllipse(brush, r)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Makes the same rounded-or-plain choice as DrawRectangle; the brush is sized to the
    ''' rectangle.
    ''' </summary>
    Public Overrides Sub FillRectangle(ByVal props As GraphicsRectangleProperties)
        Dim bx As GDIBrush = DirectCast(props.Brush.GetResource, GDIBrush)
        If bx IsNot Nothing Then
            Using brush As Brush = bx.CreateBrush(props.Rectangle.Width, props.Rectangle.Height)
                If props.Radius.X > 0 Or props.Radius.Y > 0 Then
                    GDIEX.FillRoundedRectangle(m_Graphics, brush, New RectangleF(props.Rectangle.X, props.Rectangle.Y, props.Rectangle.Width, props.Rectangle.Height), New PointF(props.Radius.X, props.Radius.Y))
                Else
                    m_Graphics.FillRectangle(brush, props.Rectangle.X, props.Rectangle.Y, props.Rectangle.Width, props.Rectangle.Height)
                End If
            End Using
        End If
    End Sub

    Public Sub New(ByVal dev As GDIDevice)
        MyBase.New(dev)
    End Sub

    ''' <summary>
    ''' Each cached ImageAttributes is disposed before the dictionary is dropped; setting it to
    ''' Nothing makes a repeated call skip straight to the base cleanup.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_OpacityAttributes IsNot Nothing Then
            For Each w As Single In m_OpacityAttributes.Keys
                m_OpacityAttributes.Item(w).Dispose()
            Next
            m_OpacityAttributes.Clear()
            m_OpacityAttributes = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub

    Public Overrides Sub DrawFillShape(ByVal props As GraphicsDrawShapeProperties)
        'Not supported
    End Sub

End Class
