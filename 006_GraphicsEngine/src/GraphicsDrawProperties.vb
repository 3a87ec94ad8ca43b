' Parameters the engine hands to the device and the context for drawing and creating resources.

Public Structure GraphicsRectangleProperties
    Public Brush As GraphicsBrush
    Public Rectangle As GraphicsRectangleF
    ''' <summary>
    ''' A vector, so the two axes can hold different values.
    ''' </summary>
    Public Radius As GraphicsVector2
    Public StrokeWidth As Single
    Public StrokeStyle As GraphicsStrokeStyle
    Public CornerStyle As GraphicsCornerStyle
End Structure

Public Structure GraphicsEllipseProperties
    Public Brush As GraphicsBrush
    Public Point As GraphicsVector2
    Public Radius As GraphicsVector2
    Public StrokeWidth As Single
    Public StrokeStyle As GraphicsStrokeStyle
End Structure

Public Structure GraphicsLineProperties
    Public Brush As GraphicsBrush
    Public Point0 As GraphicsVector2
    Public Point1 As GraphicsVector2
    Public StrokeWidth As Single
    Public StrokeStyle As GraphicsStrokeStyle
End Structure

''' <summary>
''' Source and Destination are fractions from 0 to 1 of the bitmap and of the target.
''' </summary>
Public Structure GraphicsBitmapProperties
    Public Bitmap As GraphicsBitmapResource
    ''' <summary>
    ''' Example: with Source set to the right half and Destination to the whole target, the bitmap's
    ''' right half is stretched over the full target.
    ''' </summary>
    Public Source As GraphicsRectangleF
    Public Destination As GraphicsRectangleF
    Public Opacity As Single
End Structure

''' <summary>
''' Places a rendered object surface in the composition.
''' </summary>
Public Structure GraphicsModelProperties
    Public Surface As GraphicsSurface
    ''' <summary>
    ''' The vertex buffer whose geometry the Surface is drawn on, such as one built from CreatePlane
    ''' or CreateCube.
    ''' </summary>
    Public Buffer As GraphicsVertexBufferResource
    Public Transform As GraphicsTransform
    Public Location As GraphicsVector
    Public Dimensions As GraphicsVector
    Public Opacity As Single
    Public Perspective As GraphicsPerspective
    Public CompositingMode As GraphicsCompositingMode
    Public Crop As GraphicsCrop
    Public MaskMode As GraphicsMaskMode
    Public MaskInverted As Boolean
    Public AspectRatio As Single
    Public Wrap As GraphicsWrap
End Structure

Public Structure GraphicsDrawEffectProperties
    Public Surface As GraphicsEffectSurface
End Structure

Public Structure GraphicsRenderTargetProperties
    Public Size As GraphicsSize
    Public Quality As GraphicsQuality
    Public AlphaType As GraphicsAlphaType
    Public PixelFormat As GraphicsPixelFormat
End Structure

Public Structure GraphicsBrushProperties
    Public Type As GraphicsBrushType
    Public Color As ColorF
    Public Stops() As GraphicsGradientStop
    Public StartPoint As GraphicsVector2
    Public EndPoint As GraphicsVector2
    Public Center As GraphicsVector2
    Public CenterOffset As GraphicsVector2
    Public Radius As GraphicsVector2
    Public Offset As GraphicsVector2
    Public BitmapScale As GraphicsVector2
    Public Bitmap As GraphicsBitmap
    Public WrapX As GraphicsWrap
    Public WrapY As GraphicsWrap
    Public BitmapSizeMode As GraphicsBitmapSizeMode
End Structure

Public Structure GraphicsStrokeStyleProperties
    Public DashStyle As GraphicsDashStyle
    Public DashCap As GraphicsDashCap
End Structure

Public Structure GraphicsBitmapGeneratorProperties
    Public Size As GraphicsSize
    Public Type As GraphicsBitmapGeneratorType
    Public Value As String
End Structure

''' <summary>
''' Text layout settings without the brushes.
''' </summary>
Public Class GraphicsTextPropertiesBase
    Public FontFamily As String
    Public FontSize As Single
    ''' <summary>
    ''' Starts at Normal, as does FontStretch, while the other enum fields start at their zero
    ''' member and the numbers at 0.
    ''' </summary>
    Public FontWeight As GraphicsFontWeight = GraphicsFontWeight.Normal
    Public FontStyle As GraphicsFontStyle
    Public FontStretch As GraphicsFontStretch = GraphicsFontStretch.Normal
    Public TextAlign As GraphicsTextAlign
    Public VerticalAlign As GraphicsVerticalAlign
    Public WordWrapping As GraphicsWordWrapping
    Public ReadingDirection As GraphicsReadingDirection
    Public Effect As GraphicsTextEffect
    Public LineSpacing As Single
    Public LetterSpacing As Single
    Public Width As Single
    Public Height As Single
    Public Depth As Single
    Public AutoSize As GraphicsAutoSize
    Public IgnoreOverhang As Boolean
    ''' <summary>
    ''' Nothing until ImportDecorations runs.
    ''' </summary>
    Public Decorations() As GraphicsTextDecorationProperties

    ''' <summary>
    ''' Takes a copy of each GraphicsTextDecoration in the list.
    ''' </summary>
    Public Sub ImportDecorations(ByVal l As GraphicsPropertiesList)
        ' Decorations is always replaced by a new array, which is empty when l is Nothing, so
        ' after this call it is never Nothing.
        Dim d As New List(Of GraphicsTextDecorationProperties)
        If l IsNot Nothing Then
            For Each t As GraphicsTextDecoration In CType(l.ToArray(Of GraphicsTextDecoration)(), GraphicsTextDecoration())
                ' Field values are copied into new items, so assigning a field on a source
                ' decoration later does not change this array.
                d.Add(New GraphicsTextDecorationProperties With {.Location = t.Location, .FillBrush = t.FillBrush, .StrokeBrush = t.StrokeBrush, .StrokeStyle = t.StrokeStyle, .StrokeThickness = t.StrokeThickness})
            Next
        End If
        Decorations = d.ToArray
    End Sub

    ''' <summary>
    ''' Left and right swap for right-to-left text.
    ''' </summary>
    Public Function GetActualTextAlign() As GraphicsTextAlign
        ' Example: RightToLeft with Left gives Right, and with Right gives Left; any other
        ' alignment, and every alignment in left-to-right text, is returned as it is.
        If ReadingDirection = GraphicsReadingDirection.RightToLeft Then
            If TextAlign = GraphicsTextAlign.Left Then Return GraphicsTextAlign.Right
            If TextAlign = GraphicsTextAlign.Right Then Return GraphicsTextAlign.Left
        End If
        Return TextAlign
    End Function
End Class

''' <summary>
''' Adds the fill and stroke brushes; the constructor sets only fonts, brushes, stroke and size,
''' leaving alignment, spacing, Depth and Decorations at their defaults.
''' </summary>
Public Class GraphicsTextProperties
    Inherits GraphicsTextPropertiesBase

    Public FillBrush As GraphicsBrush
    Public StrokeBrush As GraphicsBrush
    Public StrokeStyle As GraphicsStrokeStyle
    Public StrokeThickness As Single

    Public Sub New(ByVal fontFamily As String, ByVal fontSize As Single, ByVal fontWeight As GraphicsFontWeight, ByVal fontStyle As GraphicsFontStyle, ByVal fontStretch As GraphicsFontStretch,
                   ByVal strokeBrush As GraphicsBrush, ByVal strokeStyle As GraphicsStrokeStyle, ByVal strokeThickness As Single, ByVal fill As GraphicsBrush,
                   ByVal width As Single, ByVal height As Single)
        Me.FontFamily = fontFamily
        Me.FontSize = fontSize
        Me.FontWeight = fontWeight
        Me.FontStyle = fontStyle
        Me.FontStretch = fontStretch
        Me.StrokeBrush = strokeBrush
        Me.StrokeStyle = strokeStyle
        Me.StrokeThickness = strokeThickness
        FillBrush = fill
        Me.Width = width
        Me.Height = height
    End Sub
End Class

Public Class GraphicsVertexDescription
    ''' <summary>
    ''' Assigned straight from the constructor's argument, so the caller and this object share the
    ''' same array.
    ''' </summary>
    Public Vertices() As GraphicsVertex
    ''' <summary>
    ''' Decides how Vertices are read: CreatePlane's four strip vertices make two triangles, while
    ''' CreateCube's list needs six per face, 36 in all.
    ''' </summary>
    Public Type As GraphicsVertexType

    Public Sub New(ByVal vertices() As GraphicsVertex, ByVal type As GraphicsVertexType)
        Me.Vertices = vertices
        Me.Type = type
    End Sub

    ''' <summary>
    ''' True for closed solids whose back faces the device culls.
    ''' </summary>
    Public CullBack As Boolean

    ''' <summary>
    ''' Chains to the first constructor, then sets CullBack, which the first constructor leaves
    ''' False.
    ''' </summary>
    Public Sub New(ByVal vertices() As GraphicsVertex, ByVal flag As Boolean, ByVal type As GraphicsVertexType)
        Me.New(vertices, type)
        CullBack = flag
    End Sub
End Class
