''' <summary>
''' Renders a QR code for its Text property. The text is stored both as a property and as a data
''' entry. A property change updates the data entry and invalidates the render, and an incoming data
''' item named after the object plus ".Text" sets the property. On render, GetQRBitmap asks the
''' device for a square bitmap, reusing a cached one when the text has not changed, and draws it
''' centred and letterboxed inside the object's aspect ratio.
''' </summary>
<GraphicsXMLAttribute("QRCode", True)>
Public Class QRObject
    Inherits GraphicsObject

    ''' <summary>
    ''' The text the cached m_Bitmap was generated from; it is compared on each render to skip
    ''' regeneration.
    ''' </summary>
    Private m_Content As String = ""

    Public Const TEXT_PROPERTY As String = "Text"
    Private Const DEFAULT_TEXT As String = "https://www.qrcode.example"
    ''' <summary>
    ''' Pixel width and height of the generated square bitmap.
    ''' </summary>
    Private Const QR_WIDTH As Integer = 512
    Private m_Bitmap As GraphicsBitmapResource

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(TEXT_PROPERTY, DEFAULT_TEXT)

        CreateData(GraphicsDataFlags.None)
        ' Mirrors the property's default value so the data entry and the property start equal.
        m_Data.Add(TEXT_PROPERTY, GraphicsDataType.Text, Nothing, Nothing, Nothing, DEFAULT_TEXT)
    End Sub

    Friend Overrides Function GetData() As GraphicsEngine.IGraphicsData
        Return m_Data
    End Function

    Public Property Text() As String
        Get
            Return CStr(GetProperty(TEXT_PROPERTY).Value)
        End Get
        Set(ByVal value As String)
            GetProperty(TEXT_PROPERTY).Value = value
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsEngine.GraphicsPropertyEventArgs)
        With e.Property
            If .Name = TEXT_PROPERTY Then
                m_Data.UpdateValue(TEXT_PROPERTY, CStr(.Value))
                Invalidate(InvalidatedType.Render)
            End If
        End With


        MyBase.OnPropertyChanged(e)
    End Sub

    Protected Overrides Sub OnProcessData(ByVal i() As IGraphicsDataItem)
        For Each d As IGraphicsDataItem In i
            ' Matches by full name; for example, an object named Code1 takes only the item named
            ' Code1.Text.
            If d.Name = Name & ".Text" Then
                Text = d.Value
            End If
        Next

        MyBase.OnProcessData(i)
    End Sub

    ''' <summary>
    ''' Returns Nothing for empty content. On a cache miss it generates a new bitmap. If generation
    ''' fails, it returns Nothing and leaves the old bitmap and m_Content untouched.
    ''' </summary>
    Private Function GetQRBitmap(ByVal content As String) As GraphicsBitmapResource
        If Not String.IsNullOrEmpty(content) Then
            If content = m_Content And m_Bitmap IsNot Nothing Then Return m_Bitmap
            Dim p As New GraphicsBitmapGeneratorProperties
            p.Size = New GraphicsSize(QR_WIDTH, QR_WIDTH)
            p.Type = GraphicsBitmapGeneratorType.QRCode
            p.Value = content
            Dim bm As GraphicsBitmapResource = m_Composition.Device.CreateBitmap(p)
            If bm IsNot Nothing Then
                m_Content = content
                ' The old bitmap is disposed only after the replacement has been created, so a
                ' failed generation never leaves the cache empty.
                If m_Bitmap IsNot Nothing Then
                    m_Bitmap.Dispose()
                    m_Bitmap = Nothing
                End If
                m_Bitmap = bm
                Return bm
            End If
        End If
        Return Nothing
    End Function

    Protected Overrides Sub OnRender(ByVal ctx As GraphicsEngine.GraphicsContext)
        ' The background is cleared to white even when there is no text or no bitmap.
        ctx.Clear(Surface, ColorF.White)
        ctx.BeginRender(Surface)

        Dim szText As String = Text
        If Not String.IsNullOrEmpty(szText) Then
            Dim bm As GraphicsBitmapResource = GetQRBitmap(szText)
            If bm IsNot Nothing Then
                Dim dims As GraphicsVector = Dimensions
                Dim propBitmap As New GraphicsBitmapProperties
                With propBitmap
                    .Bitmap = bm
                    .Opacity = 1.0F
                    .Source = New GraphicsRectangleF(0, 0, 1, 1)
                    ' The destination is in unit coordinates, and c is the bitmap's own aspect
                    ' ratio of 1. Example: a 200x100 object gives ar 2, so wx = 0.5 and the square
                    ' spans x 0.25 to 0.75 at full height. A 100x200 object gives ar 0.5, so wy =
                    ' 0.5 and the square spans y 0.25 to 0.75.
                    Dim ar As Single = dims.X / dims.Y
                    Dim c As Single = 1.0F
                    If ar >= c Then
                        Dim wx As Single = 1.0F - 1.0F / ar * c
                        .Destination = New GraphicsRectangleF(wx / 2, 0, 1.0F - wx, 1.0F)
                    Else
                        Dim wy As Single = 1.0F - ar / c
                        .Destination = New GraphicsRectangleF(0, wy / 2, 1, 1.0F - wy)
                    End If
                End With

                ctx.DrawBitmap(propBitmap)
            End If
        End If
        ctx.EndRender()
    End Sub

    Protected Overrides Sub DisposeInternal()
        If m_Bitmap IsNot Nothing Then
            m_Bitmap.Dispose()
            m_Bitmap = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
