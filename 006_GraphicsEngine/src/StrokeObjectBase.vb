''' <summary>
''' Adds an outline to the fill base: a stroke brush, a thickness and a stroke style. The brush
''' defaults to white and the thickness to 0, so no outline is drawn until a thickness is set.
''' Changing any of the three triggers a redraw. Each change is then passed to BrushObjectBase, so
''' Fill handling still runs in subclasses.
''' </summary>
Public MustInherit Class StrokeObjectBase
    Inherits BrushObjectBase

    Public Const STROKE_BRUSH_PROPERTY As String = "Stroke"
    Public Const STROKE_THICKNESS_PROPERTY As String = "StrokeThickness"
    Public Const STROKE_STYLE_PROPERTY As String = "StrokeStyle"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(STROKE_BRUSH_PROPERTY, GetType(GraphicsBrush))
        ' The default is a Single literal, matching the GetPropertySingle and SetPropertySingle
        ' accessors used below.
        AddProperty(STROKE_THICKNESS_PROPERTY, 0.0F)
        AddProperty(STROKE_STYLE_PROPERTY, GetType(GraphicsStrokeStyle))
        Me.StrokeBrush = New GraphicsBrush(c)
        Me.StrokeBrush.Color = ColorF.White
        Me.StrokeStyle = New GraphicsStrokeStyle(c)
    End Sub

    <System.ComponentModel.Category("Brush")>
    Public Property StrokeThickness() As Single
        Get
            Return GetPropertySingle(STROKE_THICKNESS_PROPERTY)
        End Get
        Set(ByVal value As Single)
            SetPropertySingle(STROKE_THICKNESS_PROPERTY, value)
        End Set
    End Property

    <System.ComponentModel.Category("Brush")>
    Public Property StrokeBrush() As GraphicsBrush
        Get
            Return GetProperty(STROKE_BRUSH_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsBrush)
            GetProperty(STROKE_BRUSH_PROPERTY).Value = Value
        End Set
    End Property

    <System.ComponentModel.Category("Brush")>
    Public Property StrokeStyle() As GraphicsStrokeStyle
        Get
            Return GetProperty(STROKE_STYLE_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsStrokeStyle)
            GetProperty(STROKE_STYLE_PROPERTY).Value = Value
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        Select Case e.Property.Name
            Case STROKE_BRUSH_PROPERTY, STROKE_THICKNESS_PROPERTY, STROKE_STYLE_PROPERTY
                Invalidate(InvalidatedType.Render)
        End Select
        MyBase.OnPropertyChanged(e)
    End Sub
End Class
