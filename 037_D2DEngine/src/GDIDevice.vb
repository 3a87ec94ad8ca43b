' Creates GDI-backed engine resources by wrapping System.Drawing objects: surfaces, bitmaps,
' brushes, effects, text, transforms and window swap chains. The constructor builds one
' GDIContext, and GetContext returns that same instance every time, so all drawing through a
' device shares its cache and state. Font queries enumerate the installed families. Requests for
' shapes, text vertices and generated bitmaps return Nothing.
Imports System.Drawing
Imports GraphicsEngine

Public Class GDIDevice

    Inherits Win32Device

    Private m_Context As GDIContext

    ''' <summary>
    ''' Wraps the surface's Bitmap object with no file name instead of loading an image.
    ''' </summary>
    Public Overrides Function CreateBitmap(s As GraphicsSurface) As GraphicsBitmapResource
        Dim sf As GDISurface = DirectCast(s, GDISurface)
        Return New GDIBitmap(s.Size, Nothing, sf.Bitmap, False)
    End Function

    Public Overrides Function CreateBitmap(filename As String) As GraphicsBitmapResource
        ' Bitmap.FromFile keeps the file open while the image lives, and the DirectCast throws if
        ' the file decodes to a metafile rather than a bitmap.
        Dim src As Bitmap = DirectCast(Bitmap.FromFile(filename), Bitmap)
        Return New GDIBitmap(New GraphicsSize(src.Size.Width, src.Size.Height), filename, src, True)
    End Function

    Public Overrides Function CreateBrush(props As GraphicsBrushProperties) As GraphicsBrushResource
        Return New GDIBrush(props)
    End Function

    Public Overrides Function CreateEffect(props As GraphicsEffectProperties) As GraphicsEffectResource
        Return New GDIEffect(props)
    End Function

    Public Overrides Function CreateStrokeStyle(props As GraphicsStrokeStyleProperties) As GraphicsStrokeStyleResource
        Return New GDIStrokeStyle
    End Function

    Public Overrides Function CreateSurface(props As GraphicsSurfaceProperties) As GraphicsSurface
        Return New GDISurface(props)
    End Function

    Public Overrides Function CreateSwapChain(w As GraphicsWindow) As GraphicsSwapChain
        Return New GDISwapChain(Me, w)
    End Function

    Public Overrides Function CreateText(props As GraphicsTextProperties) As GraphicsText
        Return New GDIText(props)
    End Function

    Public Overrides Function CreateTransform(props As GraphicsTransformProperties) As GraphicsTransformResource
        Return New GDITransform(props)
    End Function

    Public Overrides Function CreateVertexBuffer(v As GraphicsVertexDescription) As GraphicsVertexBufferResource
        Return New GraphicsVertexBufferResource(v)
    End Function

    Public Overrides Function GetContext() As GraphicsContext
        Return m_Context
    End Function

    Public Overrides Function GetFontFamilyNames() As String()
        Dim names As List(Of String) = New List(Of String)
        ' Returns one name per installed family, in the order Families returns them.
        Dim fonts As FontFamily() = Drawing.FontFamily.Families
        For Each f As FontFamily In fonts
            names.Add(f.Name)
        Next
        Return names.ToArray
    End Function

    Public Overrides Function GetFonts() As GraphicsFont()
        Dim names As List(Of GraphicsFont) = New List(Of GraphicsFont)
        Dim fonts As FontFamily() = Drawing.FontFamily.Families
        For Each f As FontFamily In fonts
            ' Each family is reported with normal weight, style and stretch and with its name in
            ' both name slots, so bold or italic faces are not listed separately.
            names.Add(New GraphicsFont(f.Name, f.Name, GraphicsFontWeight.Normal, GraphicsFontStyle.Normal, GraphicsFontStretch.Normal))
        Next
        Return names.ToArray
    End Function

    Public Sub New(ByVal fps As GraphicsRational)
        MyBase.New(fps)
        ' The context is created once here and kept for the device's lifetime.
        m_Context = New GDIContext(Me)
    End Sub

    Public Overrides Function CreateEffectsSurface(ByVal s As GraphicsSurface) As GraphicsEffectSurface
        Return New GDIEffectSurface(DirectCast(s, GDISurface))
    End Function

    Public Overrides Function CreateBitmap(ByVal filename As String, ByVal s As IO.Stream) As GraphicsBitmapResource
        ' GDI+ needs the stream to stay open for as long as the decoded Bitmap is used; the same
        ' metafile cast rule applies as for files.
        Dim src As Bitmap = DirectCast(Bitmap.FromStream(s), Bitmap)
        Return New GDIBitmap(New GraphicsSize(src.Size.Width, src.Size.Height), filename, src, True)
    End Function

    Public Overrides Function CreateTextVertex(props As GraphicsTextPropertiesBase, text As String) As GraphicsVertexDescription
        Return Nothing
    End Function

    Public Overrides Function CreateShape(ByVal props As GraphicsShapeProperties) As GraphicsShapeResource
        Return Nothing  'Not supported
    End Function

    Public Overrides Function CreateBitmap(props As GraphicsBitmapGeneratorProperties) As GraphicsBitmapResource
        Return Nothing
    End Function

End Class
