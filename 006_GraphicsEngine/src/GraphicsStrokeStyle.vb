''' <summary>
''' Stroke settings stored as two named properties, dash style and dash cap, which default to Solid
''' and Square. They convert to and from a GraphicsStrokeStyleProperties value. The device stroke
''' style is built from that value through the base class's lazy GetResource. Clone copies the
''' values through that value into a new style in the same composition.
''' </summary>
<GraphicsXMLAttribute("StrokeStyle", True)>
Public Class GraphicsStrokeStyle
    Inherits GraphicsResourceProperties

    Public Const DASH_STYLE As String = "DashStyle"
    Public Const DASH_CAP As String = "DashCap"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(DASH_STYLE, GraphicsDashStyle.Solid)
        AddProperty(DASH_CAP, GraphicsDashCap.Square)
    End Sub

    Public Overrides Function Clone() As Object
        ' The clone shares the composition but holds its own properties, so it builds and owns a
        ' separate resource.
        Dim newStyle As New GraphicsStrokeStyle(m_Composition)
        newStyle.FromProperties(ToProperties())
        Return newStyle
    End Function

    Public Sub FromProperties(ByVal p As GraphicsStrokeStyleProperties)
        DashStyle = p.DashStyle
        DashCap = p.DashCap
    End Sub

    Public Function ToProperties() As GraphicsStrokeStyleProperties
        Return New GraphicsStrokeStyleProperties() With {.DashStyle = DashStyle, .DashCap = DashCap}

    End Function

    Public Property DashStyle As GraphicsDashStyle
        Get
            ' The stored value is read back through CInt and then converted to the enum, so it
            ' must be convertible to an integer.
            Return CInt(GetProperty(DASH_STYLE).Value)
        End Get
        Set(ByVal value As GraphicsDashStyle)
            GetProperty(DASH_STYLE).Value = value

        End Set
    End Property

    Public Property DashCap As GraphicsDashCap
        Get
            Return CInt(GetProperty(DASH_CAP).Value)

        End Get
        Set(ByVal value As GraphicsDashCap)
            GetProperty(DASH_CAP).Value = value

        End Set
    End Property

    ''' <summary>
    ''' Takes a snapshot of the current values; GetResource calls this only after a change has
    ''' marked the resource dirty.
    ''' </summary>
    Protected Overrides Function CreateResource() As GraphicsResource
        Dim sProp As GraphicsStrokeStyleProperties = ToProperties()
        Return m_Composition.Device.CreateStrokeStyle(sProp)
    End Function

    Public Overrides Function ToString() As String
        ' Shows only the dash style name, not the cap.
        Return DashStyle.ToString()
    End Function
End Class

Public Class GraphicsStrokeStyleResource
    Inherits GraphicsResource

End Class
