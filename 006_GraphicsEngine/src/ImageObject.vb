''' <summary>
''' Object that draws a bitmap source into its surface, placed according to a size mode that
''' defaults to Centered. The Bitmap property is tied to a visible data item named "Source", so the
''' picture can be supplied and refreshed through the data path. The constructor creates the data
''' store and then the bitmap data before assigning the first bitmap, so that assignment can already
''' reach the data item. Rendering lays the bitmap out in coordinates relative to the surface, where
''' 0 to 1 spans the whole surface.
''' </summary>
<GraphicsXMLAttribute("Image")>
Public Class ImageObject
    Inherits GraphicsObject

    Private Const BITMAP_PROPERTY As String = "Bitmap"
    Public Const BITMAP_SIZE_MODE_PROPERTY As String = "SizeMode"
    Private Const DATA_NAME As String = "Source"

    Private m_BitmapData As GraphicsDataBitmap

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(BITMAP_PROPERTY, GetType(GraphicsBitmapSource))
        AddProperty(BITMAP_SIZE_MODE_PROPERTY, GraphicsBitmapSizeMode.Centered)
        CreateData(GraphicsDataFlags.None)
        ' Has to come after CreateData, which is the step that populates m_Data.
        m_BitmapData = New GraphicsDataBitmap(m_Data, GetProperty(BITMAP_PROPERTY), DATA_NAME, Me)
        Me.Bitmap = New GraphicsBitmapSource(c)
    End Sub

    Public Property Bitmap() As GraphicsBitmap
        Get
            Return GetProperty(BITMAP_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsBitmap)
            GetProperty(BITMAP_PROPERTY).Value = value
        End Set
    End Property

    Public Property SizeMode() As GraphicsBitmapSizeMode
        Get
            ' The stored enum value is read back through CInt and converted to
            ' GraphicsBitmapSizeMode.
            Return CInt(GetProperty(BITMAP_SIZE_MODE_PROPERTY).Value)
        End Get
        Set(ByVal value As GraphicsBitmapSizeMode)
            GetProperty(BITMAP_SIZE_MODE_PROPERTY).Value = value
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        Dim xp As GraphicsProperty = e.Property
        If xp.Name = BITMAP_PROPERTY Then
            Invalidate(InvalidatedType.Render)
            ' A change coming from the bitmap's Position only redraws. Every other Bitmap change
            ' also refreshes the data item. The Nothing check covers calls made before
            ' m_BitmapData is assigned.
            If e.GetSourceName <> BITMAP_PROPERTY & ".Position" Then
                If Not m_BitmapData Is Nothing Then
                    m_BitmapData.Update()
                End If
            End If
        ElseIf xp.Name = BITMAP_SIZE_MODE_PROPERTY Then
            Invalidate(InvalidatedType.Render)
        End If
        MyBase.OnPropertyChanged(e)
    End Sub

    Protected Overrides Sub OnProcessData(i() As IGraphicsDataItem)
        ' No Nothing check here, because the constructor always creates m_BitmapData.
        m_BitmapData.ProcessPending(i)
        MyBase.OnProcessData(i)
    End Sub

    Protected Overrides Sub OnRender(ByVal ctx As GraphicsContext)
        ctx.Clear(Me.Surface, ColorF.Transparent)
        ctx.BeginRender(Me.Surface)

        Dim bview As New GraphicsBitmapProperties
        bview.Bitmap = Me.Bitmap.GetResource()

        If Not bview.Bitmap Is Nothing Then
            Dim [dim] As GraphicsVector = Me.Dimensions

            Select Case Me.SizeMode
                Case GraphicsBitmapSizeMode.Normal
                    ' Normal draws the bitmap at its pixel size from the top-left corner: a 50x20
                    ' bitmap in a 100x40 object gets a width and height of 0.5 each.
                    bview.Source = New GraphicsRectangleF(0, 0, 1, 1)
                    Dim w As Single = bview.Bitmap.Size.Width / [dim].X
                    Dim h As Single = bview.Bitmap.Size.Height / [dim].Y
                    bview.Destination = New GraphicsRectangleF(0, 0, w, h)

                Case GraphicsBitmapSizeMode.TopRight
                    bview.Source = New GraphicsRectangleF(0, 0, 1, 1)
                    Dim w As Single = bview.Bitmap.Size.Width / [dim].X
                    Dim h As Single = bview.Bitmap.Size.Height / [dim].Y
                    ' Same size as Normal, shifted so the right edge meets the surface edge: with
                    ' w = 0.5 the left edge sits at 0.5.
                    bview.Destination = New GraphicsRectangleF(1 - w, 0, w, h)

                Case GraphicsBitmapSizeMode.Centered
                    bview.Source = New GraphicsRectangleF(0, 0, 1, 1)
                    ' src is the object's aspect ratio and dest the bitmap's. The bitmap is scaled
                    ' to fit while keeping its proportions and is centred on the spare axis. A
                    ' 200x100 object with a 100x100 bitmap gives src 2 and dest 1, so w = 0.5 and
                    ' the image spans 0.25 to 0.75 horizontally at full height.
                    Dim src As Single = [dim].X / [dim].Y
                    Dim dest As Single = bview.Bitmap.Size.Width / bview.Bitmap.Size.Height
                    If src >= dest Then
                        Dim w As Single = 1 - (1 / src * dest)
                        bview.Destination = New GraphicsRectangleF(w / 2, 0, 1 - w, 1)
                    Else
                        ' This branch covers a taller object than the bitmap: 100x200 against a
                        ' square bitmap gives h = 0.5, so the image spans 0.25 to 0.75 vertically.
                        Dim h As Single = 1 - (src / dest)
                        bview.Destination = New GraphicsRectangleF(0, h / 2, 1, 1 - h)
                    End If
                Case Else
                    ' Any other mode stretches the whole bitmap over the whole surface.
                    bview.Source = New GraphicsRectangleF(0, 0, 1, 1)
                    bview.Destination = New GraphicsRectangleF(0, 0, 1, 1)
            End Select

            bview.Opacity = 1
            ctx.DrawBitmap(bview)
        End If

        ctx.EndRender()
    End Sub

    Friend Overrides Function GetData() As IGraphicsData
        Return m_Data
    End Function
End Class
