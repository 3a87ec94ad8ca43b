''' <summary>
''' Stores a transform's pan, scale, rotation and rotation origin as vector properties and turns
''' them into a device resource. CreateResource copies the current vectors, plus owner scale and
''' center offset, into a GraphicsTransformProperties and asks the composition's device to build the
''' transform. The per-axis properties read a whole vector, change one component and write the
''' vector back through its property setter. Rotation is stored in radians but exposed per axis in
''' degrees. SetOwnerScale and SetCenterOffset hold extra state outside the property store and call
''' Invalidate only when the value changes.
''' </summary>
<GraphicsXMLAttribute("Transform", True)> _
Public Class GraphicsTransform
    Inherits GraphicsResourceProperties

    Protected Overrides Function CreateResource() As GraphicsResource
        Dim props As GraphicsTransformProperties
        props.Scale = Me.Scale
        props.OwnerScale = Me.m_OwnerScale
        props.Pan = Me.Pan
        props.Rotate = Me.Rotate
        props.RotateOrigin = Me.RotateOrigin
        props.CenterOffset = Me.m_CenterOffset
        Return Me.m_Composition.Device.CreateTransform(props)
    End Function

    ''' <summary>
    ''' Copies only the four stored vectors into a transform on the same composition. In the copy,
    ''' owner scale and center offset keep their defaults of (1,1,1) and zero.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim t As New GraphicsTransform(Me.m_Composition)
        t.Pan = Me.Pan
        t.Scale = Me.Scale
        t.RotateOrigin = Me.RotateOrigin
        t.Rotate = Me.Rotate
        Return t
    End Function

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        ' Each vector is registered under its constant name, which the Pan, Rotate, RotateOrigin
        ' and Scale accessors use to look it up.
        Me.AddProperty(SCALE_PROPERTY, New GraphicsVector(1.0F, 1.0F, 1.0F))
        Me.AddProperty(PAN_PROPERTY, GraphicsVector.Zero)
        Me.AddProperty(ROTATE_PROPERTY, GraphicsVector.Zero)
        Me.AddProperty(ROTATE_ORIGIN_PROPERTY, New GraphicsVector(0.0F, 0.0F, -1.0F))
    End Sub
    Public Property PanX As Single
        Get
            Return Me.Pan.X
        End Get
        Set(value As Single)
            ' Reads the whole vector, replaces one axis and writes it back through Pan, so the
            ' change goes through SetPropertyVector like a full assignment. The other axis setters
            ' work the same way.
            Dim v As GraphicsVector = Me.Pan
            v.X = value
            Me.Pan = v
        End Set
    End Property
    Public Property PanY As Single
        Get
            Return Me.Pan.Y
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Me.Pan
            v.Y = value
            Me.Pan = v
        End Set
    End Property
    Public Property PanZ As Single
        Get
            Return Me.Pan.Z
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Me.Pan
            v.Z = value
            Me.Pan = v
        End Set
    End Property
    Public Property RotateX As Single
        Get
            ' Stored in radians and shown in degrees. For example, setting RotateX to 90 stores
            ' about 1.5708, and reading it converts back to degrees.
            Return GraphicsHelper.RadiansToDegrees(Me.Rotate.X)
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Me.Rotate
            v.X = GraphicsHelper.DegreesToRadians(value)
            Me.Rotate = v
        End Set
    End Property
    Public Property RotateY As Single
        Get
            Return GraphicsHelper.RadiansToDegrees(Me.Rotate.Y)
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Me.Rotate
            v.Y = GraphicsHelper.DegreesToRadians(value)
            Me.Rotate = v
        End Set
    End Property
    Public Property RotateZ As Single
        Get
            Return GraphicsHelper.RadiansToDegrees(Me.Rotate.Z)
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Me.Rotate
            v.Z = GraphicsHelper.DegreesToRadians(value)
            Me.Rotate = v
        End Set
    End Property
    Public Property ScaleX As Single
        Get
            Return Me.Scale.X
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Me.Scale
            v.X = value
            Me.Scale = v
        End Set
    End Property
    Public Property ScaleY As Single
        Get
            Return Me.Scale.Y
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Me.Scale
            v.Y = value
            Me.Scale = v
        End Set
    End Property
    Public Property ScaleZ As Single
        Get
            Return Me.Scale.Z
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Me.Scale
            v.Z = value
            Me.Scale = v
        End Set
    End Property
    Public Property RotateOriginX As Single
        Get
            Return Me.RotateOrigin.X
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Me.RotateOrigin
            v.X = value
            Me.RotateOrigin = v
        End Set
    End Property
    Public Property RotateOriginY As Single
        Get
            Return Me.RotateOrigin.Y
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Me.RotateOrigin
            v.Y = value
            Me.RotateOrigin = v
        End Set
    End Property
    Public Property RotateOriginZ As Single
        Get
            Return Me.RotateOrigin.Z
        End Get
        Set(value As Single)
            Dim v As GraphicsVector = Me.RotateOrigin
            v.Z = value
            Me.RotateOrigin = v
        End Set
    End Property

    ''' <summary>
    ''' Hidden from designer property grids. The per-axis properties expose the same values.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property Pan() As GraphicsVector
        Get
            Return Me.GetPropertVector(PAN_PROPERTY)
        End Get
        Set(ByVal value As GraphicsVector)
            Me.SetPropertyVector(PAN_PROPERTY, value)
        End Set
    End Property
    <System.ComponentModel.Browsable(False)>
    Public Property Rotate() As GraphicsVector
        Get
            Return Me.GetPropertVector(ROTATE_PROPERTY)
        End Get
        Set(ByVal value As GraphicsVector)
            Me.SetPropertyVector(ROTATE_PROPERTY, value)
        End Set
    End Property
    <System.ComponentModel.Browsable(False)>
    Public Property RotateOrigin() As GraphicsVector
        Get
            Return Me.GetPropertVector(ROTATE_ORIGIN_PROPERTY)
        End Get
        Set(ByVal value As GraphicsVector)
            Me.SetPropertyVector(ROTATE_ORIGIN_PROPERTY, value)
        End Set
    End Property
    <System.ComponentModel.Browsable(False)>
    Public Property Scale() As GraphicsVector
        Get
            Return Me.GetPropertVector(SCALE_PROPERTY)
        End Get
        Set(ByVal value As GraphicsVector)
            Me.SetPropertyVector(SCALE_PROPERTY, value)
        End Set
    End Property
    ''' <summary>
    ''' Scale from the owner, held outside the property store and passed to the device only through
    ''' CreateResource. It starts at (1,1,1).
    ''' </summary>
    Protected m_OwnerScale As GraphicsVector = New GraphicsVector(1.0F, 1.0F, 1.0F)
    ''' <summary>
    ''' Center offset passed to the device only through CreateResource. It starts at zero.
    ''' </summary>
    Protected m_CenterOffset As New GraphicsVector(0.0F, 0.0F, 0.0F)
    Public Sub SetOwnerScale(scale As GraphicsVector)
        ' Setting an equal vector does nothing, so repeated calls with the same value do not
        ' trigger Invalidate.
        If Me.m_OwnerScale <> scale Then
            Me.m_OwnerScale = scale
            Me.Invalidate()
        End If
    End Sub
    Public Sub SetCenterOffset(offset As GraphicsVector)
        ' Same rule as SetOwnerScale: only a different offset invalidates the resource.
        If Me.m_CenterOffset <> offset Then
            Me.m_CenterOffset = offset
            Me.Invalidate()
        End If
    End Sub
    Public Const SCALE_PROPERTY As String = "Scale"
    Public Const PAN_PROPERTY As String = "Pan"
    Public Const ROTATE_PROPERTY As String = "Rotate"
    Public Const ROTATE_ORIGIN_PROPERTY As String = "RotateOrigin"
    ''' <summary>
    ''' Pan and scale are printed as stored and rotation in degrees. For example, the defaults print
    ''' PanX=0 and ScaleX=1.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim pan As GraphicsVector = Me.Pan
        Dim scale As GraphicsVector = Me.Scale
        Dim rot As GraphicsVector = Me.Rotate
        Dim rotori As GraphicsVector = Me.RotateOrigin
        Return "{PanX=" & pan.X & ",PanY=" & pan.Y & ",PanZ=" & pan.Z & _
               ",ScaleX=" & scale.X & ",ScaleY=" & scale.Y & ",ScaleZ=" & scale.Z & _
               ",RotateX=" & Me.RotateX & ",RotateY=" & Me.RotateY & ",RotateZ=" & Me.RotateZ & "}"
    End Function
End Class
