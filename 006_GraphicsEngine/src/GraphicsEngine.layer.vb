''' <summary>
''' Property-bag types attached to layers: text decoration, crop, bounding and mask. Each
''' constructor registers named properties with defaults, and the typed accessors read and write
''' them through GetProperty. GraphicsBounding resizes a destination object to the box of the object
''' it references plus padding. It also records the destination in that referenced object's own
''' bounding list. GraphicsMask allows several referenced objects and refreshes its reference only
''' when the cached object and the stored name disagree.
''' </summary>
<GraphicsXMLAttribute("TextDecoration", True)> _
Public Class GraphicsTextDecoration
    Inherits GraphicsProperties

    Public Const LOCATION_PROPERTY As String = "Location"
    Public Const FILL_PROPERTY As String = "Fill"
    Public Const STROKE_BRUSH_PROPERTY As String = "Stroke"
    Public Const STROKE_THICKNESS_PROPERTY As String = "StrokeThickness"
    Public Const STROKE_STYLE_PROPERTY As String = "StrokeStyle"

    Public Sub New()
        MyBase.New()
        AddProperty(LOCATION_PROPERTY, GraphicsTextDecorationLocation.Underline)
        AddProperty(FILL_PROPERTY, GetType(GraphicsBrush))
        AddProperty(STROKE_BRUSH_PROPERTY, GetType(GraphicsBrush))
        AddProperty(STROKE_THICKNESS_PROPERTY, CSng(0))
        AddProperty(STROKE_STYLE_PROPERTY, GetType(GraphicsStrokeStyle))
    End Sub

    Public Property Location() As GraphicsTextDecorationLocation
        Get
            ' The value is converted to Integer before the enum cast, so a stored enum or a plain
            ' integer both read back correctly.
            Return CType(CInt(GetProperty(LOCATION_PROPERTY).Value), GraphicsTextDecorationLocation)
        End Get
        Set(ByVal value As GraphicsTextDecorationLocation)
            GetProperty(LOCATION_PROPERTY).Value = value
        End Set
    End Property

    Public Property FillBrush() As GraphicsBrush
        Get
            Return CType(GetProperty(FILL_PROPERTY).Value, GraphicsBrush)
        End Get
        Set(ByVal value As GraphicsBrush)
            GetProperty(FILL_PROPERTY).Value = value
        End Set
    End Property

    Public Property StrokeBrush() As GraphicsBrush
        Get
            Return CType(GetProperty(STROKE_BRUSH_PROPERTY).Value, GraphicsBrush)
        End Get
        Set(ByVal value As GraphicsBrush)
            GetProperty(STROKE_BRUSH_PROPERTY).Value = value
        End Set
    End Property

    Public Property StrokeThickness() As Single
        Get
            Return GetPropertySingle(STROKE_THICKNESS_PROPERTY)
        End Get
        Set(ByVal value As Single)
            SetPropertySingle(STROKE_THICKNESS_PROPERTY, value)
        End Set
    End Property

    Public Property StrokeStyle() As GraphicsStrokeStyle
        Get
            Return CType(GetProperty(STROKE_STYLE_PROPERTY).Value, GraphicsStrokeStyle)
        End Get
        Set(ByVal value As GraphicsStrokeStyle)
            GetProperty(STROKE_STYLE_PROPERTY).Value = value
        End Set
    End Property

End Class

<GraphicsXMLAttribute("Crop", True)> _
Public Class GraphicsCrop
    Inherits GraphicsProperties
    Implements ICloneable

    Public Const RANGE_PROPERTY As String = "Range"
    Public Const FEATHER_PROPERTY As String = "Feather"

    Public Sub New()
        MyBase.New()
        ' The range defaults to the whole unit square, 0,0 to 1,1; the feather defaults to 8 on
        ' every side.
        AddProperty(RANGE_PROPERTY, New GraphicsRange(0, 0, 1, 1))
        AddProperty(FEATHER_PROPERTY, New GraphicsRange(8, 8, 8, 8))
    End Sub

    Public Property Range() As GraphicsRange
        Get
            Dim prop As GraphicsProperty = GetProperty(RANGE_PROPERTY)
            Dim obj As Object = prop.Value
            If obj Is Nothing Then
                ' A missing value reads as the GraphicsRange default rather than failing the cast.
                Return CType(Nothing, GraphicsRange)
            Else
                Return CType(obj, GraphicsRange)
            End If
        End Get
        Set(ByVal value As GraphicsRange)
            GetProperty(RANGE_PROPERTY).Value = value
        End Set
    End Property

    Public Property Feather() As GraphicsRange
        Get
            Dim prop As GraphicsProperty = GetProperty(FEATHER_PROPERTY)
            Dim obj As Object = prop.Value
            If obj Is Nothing Then
                Return CType(Nothing, GraphicsRange)
            Else
                Return CType(obj, GraphicsRange)
            End If
        End Get
        Set(ByVal value As GraphicsRange)
            GetProperty(FEATHER_PROPERTY).Value = value
        End Set
    End Property

    ''' <summary>
    ''' The copy is built through the public setters, so it has its own property entries holding the
    ''' same range and feather values.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim c As New GraphicsCrop
        c.Range = Me.Range
        c.Feather = Me.Feather
        Return c
    End Function
End Class

<GraphicsXMLAttribute("Bounding", True)> _
Public Class GraphicsBounding
    Inherits GraphicsObjectReference
    Implements ICloneable

    ''' <summary>
    ''' Destination objects sized from the object that owns this bounding. The list is guarded by
    ''' SyncLock because AddDestination and GetBoundedObjects may run from different threads.
    ''' </summary>
    Private m_BoundedObjects As New List(Of GraphicsObject)
    Public Const PADDING_PROPERTY As String = "Padding"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(PADDING_PROPERTY, New GraphicsRange(0, 0, 0, 0))
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim b As New GraphicsBounding(m_Composition)
        b.Object = Me.Object
        b.Padding = Me.Padding
        Return b
    End Function

    Public Property Padding() As GraphicsRange
        Get
            Dim prop As GraphicsProperty = GetProperty(PADDING_PROPERTY)
            Dim obj As Object = prop.Value
            If obj Is Nothing Then
                Return CType(Nothing, GraphicsRange)
            Else
                Return CType(obj, GraphicsRange)
            End If
        End Get
        Set(ByVal value As GraphicsRange)
            GetProperty(PADDING_PROPERTY).Value = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the destination's size changed; a move alone returns False. Example:
    ''' padding X0=2, Y0=3, X1=4, Y1=5 on a source at (10,20) sized (100,50) gives location (8,17)
    ''' and size (106,58). The location is converted from the source's anchor only when it differs
    ''' from the destination's render location. A source that is itself bound to another object is
    ''' refused with False, so bounds never chain.
    ''' </summary>
    Public Function Render(ByVal destination As GraphicsObject) As Boolean
        If m_Object Is Nothing Then
            RefreshObject()
        End If
        If m_Object IsNot Nothing Then
            With m_Object
                If .Bounding IsNot Nothing Then
                    If Not String.IsNullOrEmpty(.Bounding.Object) Then
                        Return False
                    Else
                        ' Registers the destination with the source's own bounding, which builds
                        ' the list GetBoundedObjects returns.
                        .Bounding.AddDestination(destination)
                    End If
                End If

                Dim rg As GraphicsRange = Padding
                Dim loc As GraphicsVector = .RenderLocation
                Dim dims As GraphicsVector = .Dimensions
                Dim loc2 As GraphicsVector = destination.RenderLocation
                Dim dims2 As GraphicsVector = destination.Dimensions

                loc.X -= rg.X0
                loc.Y -= rg.Y0

                dims.X += rg.X0 + rg.X1
                dims.Y += rg.Y0 + rg.Y1

                ' Negative padding can shrink a side to zero or below, so each side is clamped to
                ' 1.
                If dims.X <= 0 Then dims.X = 1
                If dims.Y <= 0 Then dims.Y = 1


                If loc <> loc2 Then
                    GraphicsObject.ConvertFromAnchored(loc, dims, .Anchor)
                    destination.Location = loc
                End If

                If dims <> dims2 Then
                    destination.Dimensions = dims
                    Return True
                End If
            End With
        End If

        Return False
    End Function

    ''' <summary>
    ''' Ignores Nothing and objects already in the list, so repeated renders register a destination
    ''' only once.
    ''' </summary>
    Public Sub AddDestination(ByVal dst As GraphicsObject)
        If dst Is Nothing Then Exit Sub

        SyncLock m_BoundedObjects
            If Not m_BoundedObjects.Contains(dst) Then
                m_BoundedObjects.Add(dst)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns a copy made under the lock, so callers can loop over it while other threads add
    ''' destinations.
    ''' </summary>
    Public Function GetBoundedObjects() As GraphicsObject()
        SyncLock m_BoundedObjects
            Return m_BoundedObjects.ToArray
        End SyncLock
    End Function

End Class

<GraphicsXMLAttribute("Mask", True)> _
Public Class GraphicsMask
    Inherits GraphicsObjectReference
    Implements ICloneable

    Public Const INVERTED_PROPERTY As String = "Inverted"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(INVERTED_PROPERTY, False)
        ' Sets the inherited multiple-objects flag, which the bounding type leaves unset.
        m_MultipleObjectsSupported = True
    End Sub

    Public Property Inverted() As Boolean
        Get
            Return CBool(GetProperty(INVERTED_PROPERTY).Value)
        End Get
        Set(ByVal value As Boolean)
            GetProperty(INVERTED_PROPERTY).Value = value
        End Set
    End Property

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim b As New GraphicsMask(m_Composition)
        b.Object = Me.Object
        b.Inverted = Me.Inverted
        Return b
    End Function

    ''' <summary>
    ''' Refreshes only when the cached object and the Object name disagree: a name is set but
    ''' nothing is cached, or an object is cached but the name is empty. When both are set or both
    ''' are empty, no refresh happens.
    ''' </summary>
    Public Sub InitializeMask()
        If m_Object Is Nothing Then
            If Not String.IsNullOrEmpty(Me.Object) Then
                RefreshObject()
            End If
        Else
            If String.IsNullOrEmpty(Me.Object) Then
                RefreshObject()
            End If
        End If
    End Sub
End Class
