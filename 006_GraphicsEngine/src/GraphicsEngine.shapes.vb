''' <summary>
''' Shape geometry held in two forms. GraphicsShape stores a property list of GraphicsPoint objects,
''' each holding X and Y as named properties. GraphicsShapeProperties is a plain array of vectors.
''' ToProperties and FromProperties convert between the two, and Clone and CreateResource both go
''' through the plain form, with the device building the resource from it.
''' GraphicsDrawShapeProperties bundles a shape with fill brush, stroke brush, stroke width and
''' stroke style for one draw call.
''' </summary>
<GraphicsXMLAttribute("Point", True)> _
Public Class GraphicsPoint
    Inherits GraphicsProperties

    Public Const X_PROPERTY As String = "X"
    Public Const Y_PROPERTY As String = "Y"

    Public Sub New()
        MyBase.New()
        AddProperty(X_PROPERTY, CSng(0))
        AddProperty(Y_PROPERTY, CSng(0))
    End Sub

    Public Property X() As Single
        Get
            Return GetPropertySingle(X_PROPERTY)
        End Get
        Set(ByVal value As Single)
            SetPropertySingle(X_PROPERTY, value)
        End Set
    End Property

    Public Property Y() As Single
        Get
            Return GetPropertySingle(Y_PROPERTY)
        End Get
        Set(ByVal value As Single)
            SetPropertySingle(Y_PROPERTY, value)
        End Set
    End Property
End Class


<GraphicsXMLAttribute("Shape", True)> _
Public Class GraphicsShape
    Inherits GraphicsResourceProperties

    Public Const POINTS_PROPERTY As String = "Points"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        ' Every new shape starts with an empty point list rather than Nothing.
        AddProperty(POINTS_PROPERTY, New GraphicsPropertiesList)
    End Sub

    Public Property Points() As GraphicsPropertiesList
        Get
            Return CType(GetProperty(POINTS_PROPERTY).Value, GraphicsPropertiesList)
        End Get
        Set(ByVal value As GraphicsPropertiesList)
            GetProperty(POINTS_PROPERTY).Value = value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing list yields an empty array. Each list item is cast to GraphicsPoint, so any other
    ''' item type throws.
    ''' </summary>
    Public Function ToProperties() As GraphicsShapeProperties
        Dim p As New GraphicsShapeProperties
        Dim l As New List(Of GraphicsVector2)
        Dim lp As GraphicsPropertiesList = Points
        If lp IsNot Nothing Then
            For i As Integer = 0 To lp.Count - 1
                Dim gp As GraphicsPoint = CType(lp.Item(i), GraphicsPoint)
                Dim v As New GraphicsVector2
                v.X = gp.X
                v.Y = gp.Y
                l.Add(v)
            Next
        End If
        p.Points = l.ToArray
        Return p
    End Function

    ''' <summary>
    ''' Builds a complete new list and assigns the Points property once at the end. A Nothing point
    ''' array produces an empty list.
    ''' </summary>
    Public Sub FromProperties(ByVal p As GraphicsShapeProperties)
        Dim l As New GraphicsPropertiesList

        If p.Points IsNot Nothing Then
            For Each pt As GraphicsVector2 In p.Points
                Dim pp As New GraphicsPoint
                pp.X = pt.X
                pp.Y = pt.Y
                l.Add(pp)
            Next
        End If

        Points = l
    End Sub

    ''' <summary>
    ''' The round trip through the plain form gives the copy its own new GraphicsPoint objects.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim s As New GraphicsShape(m_Composition)
        s.FromProperties(ToProperties)
        Return s
    End Function

    ''' <summary>
    ''' The device resource is built from the plain vector form of the current points.
    ''' </summary>
    Protected Overrides Function CreateResource() As GraphicsResource
        Return m_Composition.Device.CreateShape(ToProperties)
    End Function
End Class

Public Class GraphicsShapeProperties
    Public Points() As GraphicsVector2
End Class

Public Class GraphicsDrawShapeProperties
    Public Shape As GraphicsShape
    Public FillBrush As GraphicsBrush
    Public StrokeBrush As GraphicsBrush
    Public StrokeWidth As Single
    Public StrokeStyle As GraphicsStrokeStyle
End Class
