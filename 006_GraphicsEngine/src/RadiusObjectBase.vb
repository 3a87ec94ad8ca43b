''' <summary>
''' Stroked shape with a corner radius vector, default (0,0). The vector is hidden from the property
''' browser and edited instead as separate X and Y values under Corners. Radius changes trigger a
''' redraw.
''' </summary>
Public MustInherit Class RadiusObjectBase
    Inherits StrokeObjectBase

    Public Const RADIUS_PROPERTY As String = "Radius"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(RADIUS_PROPERTY, New GraphicsVector2(0, 0))
    End Sub

    <System.ComponentModel.Browsable(False)>
    Public Property Radius() As GraphicsVector2
        Get
            Dim o As Object = GetProperty(RADIUS_PROPERTY).Value
            If o Is Nothing Then
                Return Nothing
            Else
                Return CType(o, GraphicsVector2)
            End If
        End Get
        Set(ByVal value As GraphicsVector2)
            GetProperty(RADIUS_PROPERTY).Value = value
        End Set
    End Property

    <System.ComponentModel.Category("Corners")>
    Public Property RadiusX() As Single
        Get
            Return Me.Radius.X
        End Get
        Set(ByVal value As Single)
            ' Each component setter writes the whole vector back through Radius, keeping the other
            ' component unchanged.
            Dim r As GraphicsVector2 = Me.Radius
            r.X = value
            Me.Radius = r
        End Set
    End Property

    <System.ComponentModel.Category("Corners")>
    Public Property RadiusY() As Single
        Get
            Return Me.Radius.Y
        End Get
        Set(ByVal value As Single)
            Dim r As GraphicsVector2 = Me.Radius
            r.Y = value
            Me.Radius = r
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        If e.Property.Name = RADIUS_PROPERTY Then
            Invalidate(InvalidatedType.Render)
        End If
        MyBase.OnPropertyChanged(e)
    End Sub
End Class
