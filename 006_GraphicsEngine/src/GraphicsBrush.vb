''' <summary>
''' Keeps a brush's settings as named entries in the inherited property store and turns them into a
''' device brush on demand. The constructor registers every key with a default, and each typed
''' property reads or writes its entry through GetProperty. ToProperties snapshots the entries into
''' a GraphicsBrushProperties value. CreateResource passes that value to the composition's device,
''' and FromProperties and Clone use it to copy settings between brushes. CreateResource returns
''' Nothing whenever the current type lacks the data it needs.
''' </summary>
<GraphicsXMLAttribute("Brush", True)> _
Public Class GraphicsBrush
    Inherits GraphicsResourceProperties

    ''' <summary>
    ''' Keys under which each setting is registered in the constructor and later looked up by its
    ''' accessor, so both sides must use the same constant.
    ''' </summary>
    Public Const TYPE_PROPERTY As String = "Type"
    Public Const COLOR_PROPERTY As String = "Color"
    Public Const STARTPOINT_PROPERTY As String = "StartPoint"
    Public Const ENDPOINT_PROPERTY As String = "EndPoint"
    Public Const STOPS_PROPERTY As String = "Stops"
    Public Const CENTER_PROPERTY As String = "Center"
    Public Const CENTER_OFFSET_PROPERTY As String = "CenterOffset"
    Public Const RADIUS_PROPERTY As String = "Radius"
    Public Const WRAP_X_PROPERTY As String = "WrapX"
    Public Const WRAP_Y_PROPERTY As String = "WrapY"
    Public Const OFFSET_PROPERTY As String = "Offset"
    Public Const BITMAP_PROPERTY As String = "Bitmap"
    Public Const BITMAP_SIZEMODE_PROPERTY As String = "BitmapSizeMode"
    Public Const BITMAP_SCALE_PROPERTY As String = "BitmapScale"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        ' Every key must be registered here before its accessor runs, because the accessors only
        ' look entries up; a new brush starts as a transparent solid color.
        AddProperty(TYPE_PROPERTY, GraphicsBrushType.Color)
        AddProperty(COLOR_PROPERTY, ColorF.Transparent)
        ' Start (0,0) and end (0,1) make the default linear gradient run along Y only.
        AddProperty(STARTPOINT_PROPERTY, New GraphicsVector2(0, 0))
        AddProperty(ENDPOINT_PROPERTY, New GraphicsVector2(0, 1))
        AddProperty(STOPS_PROPERTY, New GraphicsPropertiesList())
        AddProperty(CENTER_PROPERTY, New GraphicsVector2(0.5, 0.5))
        AddProperty(CENTER_OFFSET_PROPERTY, New GraphicsVector2(0, 0))
        AddProperty(RADIUS_PROPERTY, New GraphicsVector2(0.5, 0.5))
        AddProperty(BITMAP_PROPERTY, GetType(GraphicsBitmapSource))
        AddProperty(WRAP_X_PROPERTY, GraphicsWrap.Mirror)
        AddProperty(WRAP_Y_PROPERTY, GraphicsWrap.Mirror)
        AddProperty(BITMAP_SIZEMODE_PROPERTY, GraphicsSizeMode.Stretch)
        AddProperty(OFFSET_PROPERTY, GraphicsVector2.Zero)
        AddProperty(BITMAP_SCALE_PROPERTY, New GraphicsVector2(1, 1))

        ' Replaces the registered default with a real bitmap object on the same composition, so
        ' Bitmap is not Nothing from construction on; FromProperties and CreateResource
        ' dereference it without a check.
        Bitmap = New GraphicsBitmapSource(c)
    End Sub

    ''' <summary>
    ''' Replaces any existing stops with exactly two: offset 0 in the brush color and offset 1 fully
    ''' transparent.
    ''' </summary>
    Public Sub CreateDefaultStops()
        Dim c As ColorF = Me.Color

        ' A transparent start stop would make both ends transparent and the gradient invisible, so
        ' a fixed color is substituted instead.
        If c = ColorF.Transparent Then
            c = ColorF.FromARGB(1, 1, 0, 0)
        End If

        Stops.Clear()
        Stops.Add(GraphicsGradientStop.Create(0, c))
        Stops.Add(GraphicsGradientStop.Create(1, ColorF.Transparent))
    End Sub

    ''' <summary>
    ''' Returns Nothing for Hidden, for a linear or radial gradient with no stops, and for a Bitmap
    ''' brush whose bitmap yields no resource; any other type goes to the device.
    ''' </summary>
    Protected Overrides Function CreateResource() As GraphicsResource
        Try
            If Type = GraphicsBrushType.Hidden Then
                Return Nothing
            End If

            ' Built before the checks because the gradient checks test the snapshot's stop array
            ' rather than the live list.
            Dim props As GraphicsBrushProperties = Me.ToProperties

            If Type = GraphicsBrushType.LinearGradient AndAlso props.Stops.Length = 0 Then
                Return Nothing
            ElseIf Type = GraphicsBrushType.RadialGradient AndAlso props.Stops.Length = 0 Then
                Return Nothing
            ElseIf Type = GraphicsBrushType.Bitmap AndAlso Me.Bitmap.GetResource() Is Nothing Then
                Return Nothing
            Else
                Return m_Composition.Device.CreateBrush(props)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ToProperties() As GraphicsBrushProperties
        ' The stop list is copied into a new array; the other settings are assigned as they are
        ' read from the store.
        Return New GraphicsBrushProperties() With {.Type = Me.Type, .Color = Me.Color, .Stops = Me.Stops.ToArray(Of GraphicsGradientStop)(), _
            .StartPoint = StartPoint, .EndPoint = EndPoint, .Radius = Radius, .Center = Center, .CenterOffset = CenterOffset, .Bitmap = Bitmap, _
            .WrapX = WrapX, .WrapY = WrapY, .Offset = Offset, .BitmapSizeMode = BitmapSizeMode, .BitmapScale = BitmapScale}
    End Function

    Public Sub FromProperties(ByVal b As GraphicsBrushProperties)
        Me.Type = b.Type
        Me.Color = b.Color
        Me.Stops.Clear()

        ' Each incoming stop is cloned, so this brush's list holds its own stop objects rather
        ' than those in the snapshot.
        For Each stop1 As GraphicsGradientStop In b.Stops
            Me.Stops.Add(DirectCast(stop1.Clone(), GraphicsProperties))
        Next

        Me.StartPoint = b.StartPoint
        Me.EndPoint = b.EndPoint
        Me.Radius = b.Radius
        Me.Center = b.Center
        Me.CenterOffset = b.CenterOffset
        ' The snapshot's bitmap must not be Nothing here, and the clone must be castable to
        ' GraphicsBitmap.
        Me.Bitmap = DirectCast(b.Bitmap.Clone(), GraphicsBitmap)
        Me.WrapX = b.WrapX
        Me.WrapY = b.WrapY
        Me.Offset = b.Offset
        Me.BitmapSizeMode = b.BitmapSizeMode
        Me.BitmapScale = b.BitmapScale
    End Sub

    Public Property BitmapScale() As GraphicsVector2
        Get
            Return GetProperty(BITMAP_SCALE_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsVector2)
            GetProperty(BITMAP_SCALE_PROPERTY).Value = Value
        End Set
    End Property

    Public Property Type() As GraphicsBrushType
        Get
            Return GetProperty(TYPE_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsBrushType)
            GetProperty(TYPE_PROPERTY).Value = value
        End Set
    End Property

    Public Property Color() As ColorF
        Get
            Return GetProperty(COLOR_PROPERTY).Value
        End Get
        Set(ByVal Value As ColorF)
            GetProperty(COLOR_PROPERTY).Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Not stored: derived from StartPoint and EndPoint on read and written back into them on set.
    ''' </summary>
    Public Property GradientAngle() As Single
        Get
            Dim startPoint As GraphicsVector2 = Me.StartPoint
            Dim endPoint As GraphicsVector2 = Me.EndPoint

            Return GraphicsHelper.PointsToAngle(startPoint.X, startPoint.Y, endPoint.X, endPoint.Y)
        End Get
        Set(ByVal value As Single)
            ' VB Mod on Single keeps the sign of the dividend, so 450 becomes 90 while -90 stays
            ' -90.
            value = value Mod 360

            ' The helper returns four values: start X, start Y, end X, end Y, in that order.
            Dim coords() As Single = GraphicsHelper.AngleToPoints(value)

            Dim p1 As New GraphicsVector2(coords(0), coords(1))
            Dim p2 As New GraphicsVector2(coords(2), coords(3))

            Me.StartPoint = p1
            Me.EndPoint = p2
        End Set
    End Property

    Public Property StartPoint() As GraphicsVector2
        Get
            Return GetProperty(STARTPOINT_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsVector2)
            GetProperty(STARTPOINT_PROPERTY).Value = Value
        End Set
    End Property

    Public Property EndPoint() As GraphicsVector2
        Get
            Return GetProperty(ENDPOINT_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsVector2)
            GetProperty(ENDPOINT_PROPERTY).Value = Value
        End Set
    End Property

    Public Property Stops() As GraphicsPropertiesList
        Get
            Return GetProperty(STOPS_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsPropertiesList)
            GetProperty(STOPS_PROPERTY).Value = Value
        End Set
    End Property

    Public Property Center() As GraphicsVector2
        Get
            Return GetProperty(CENTER_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsVector2)
            GetProperty(CENTER_PROPERTY).Value = Value
        End Set
    End Property

    Public Property CenterOffset() As GraphicsVector2
        Get
            Return GetProperty(CENTER_OFFSET_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsVector2)
            GetProperty(CENTER_OFFSET_PROPERTY).Value = Value
        End Set
    End Property

    Public Property Radius() As GraphicsVector2
        Get
            Return GetProperty(RADIUS_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsVector2)
            GetProperty(RADIUS_PROPERTY).Value = Value
        End Set
    End Property

    Public Property Bitmap() As GraphicsBitmap
        Get
            Return GetProperty(BITMAP_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsBitmap)
            GetProperty(BITMAP_PROPERTY).Value = value
        End Set
    End Property

    Public Property WrapX() As GraphicsWrap
        Get
            Return GetProperty(WRAP_X_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsWrap)
            GetProperty(WRAP_X_PROPERTY).Value = Value
        End Set
    End Property

    Public Property WrapY() As GraphicsWrap
        Get
            Return GetProperty(WRAP_Y_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsWrap)
            GetProperty(WRAP_Y_PROPERTY).Value = Value
        End Set
    End Property

    Public Property Offset() As GraphicsVector2
        Get
            Return GetProperty(OFFSET_PROPERTY).Value
        End Get
        Set(ByVal Value As GraphicsVector2)
            GetProperty(OFFSET_PROPERTY).Value = Value
        End Set
    End Property

    Public Property BitmapSizeMode() As GraphicsSizeMode
        Get
            Return GetProperty(BITMAP_SIZEMODE_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsSizeMode)
            GetProperty(BITMAP_SIZEMODE_PROPERTY).Value = value
        End Set
    End Property

    ''' <summary>
    ''' Enum ToString yields the member name, e.g. "LinearGradient".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Type.ToString()
    End Function

    Public Overrides Function Clone() As Object
        ' The copy shares this brush's composition, but the round trip through FromProperties
        ' gives it cloned stops and a cloned bitmap.
        Dim rc As New GraphicsBrush(m_Composition)
        rc.FromProperties(ToProperties)
        Return rc
    End Function
End Class
