''' <summary>
''' Holds an effect's settings as named properties on a composition-bound resource description, and
''' turns them into a device effect on demand. The constructor registers each property name with the
''' values from GraphicsEffectProperties.Defaults, except Type, which starts at None. The typed
''' properties read and write through GetProperty by those constant names. ToProperties gathers them
''' into one GraphicsEffectProperties value, which both CreateResource and Clone use, and
''' FromProperties writes such a value back.
''' </summary>
<GraphicsXMLAttribute("Effect", True)> _
Public Class GraphicsEffect : Inherits GraphicsResourceProperties
  Public Const TYPE_PROPERTY As String = "Type"
  Public Const BLUR_AMOUNT_PROPERTY As String = "BlurAmount"
  Public Const COLOR_PROPERTY As String = "Color"
  Public Const OFFSET_PROPERTY As String = "Offset"
  Public Const MODE_PROPERTY As String = "Mode"
  Public Const ANGLE_PROPERTY As String = "Angle"
  Public Const CENTER_OFFSET_PROPERTY As String = "CenterOffset"
  Public Const DEPTH_PROPERTY As String = "Depth"

  Public Sub New(ByVal c As GraphicsCompositionBase)
    MyBase.New(c)
    ' The structure's Defaults supply the starting values, so changing a default there changes
    ' every newly built effect.
    Dim df = GraphicsEffectProperties.Defaults()
    ' Type is set here and not from Defaults, because Defaults never assigns Type.
    AddProperty(TYPE_PROPERTY, GraphicsEffectType.None)
    AddProperty(BLUR_AMOUNT_PROPERTY, df.BlurAmount)
    AddProperty(COLOR_PROPERTY, df.Color)
    AddProperty(OFFSET_PROPERTY, df.Offset)
    AddProperty(MODE_PROPERTY, df.Mode)
    AddProperty(ANGLE_PROPERTY, df.Angle)
    AddProperty(CENTER_OFFSET_PROPERTY, df.CenterOffset)
    AddProperty(DEPTH_PROPERTY, df.Depth)
  End Sub

  Protected Overrides Function CreateResource() As GraphicsResource
    ' Snapshots the current values into a structure, and a structure is a value type, so later
    ' edits to this effect's properties do not change the value already handed to CreateEffect.
    Dim p = Me.ToProperties()
    Return m_Composition.Device.CreateEffect(p)
  End Function

  ''' <summary>
  ''' Assigns through the public setters, so each value lands in the same named-property store that
  ''' the getters read.
  ''' </summary>
  Public Sub FromProperties(ByVal p As GraphicsEffectProperties)
    Me.Type = p.Type
    Me.BlurAmount = p.BlurAmount
    Me.Color = p.Color
    Me.Mode = p.Mode
    Me.Offset = p.Offset
    Me.Angle = p.Angle
    Me.CenterOffset = p.CenterOffset
    Me.Depth = p.Depth
  End Sub

  Public Function ToProperties() As GraphicsEffectProperties
    Dim p As New GraphicsEffectProperties()
    p.Type = Me.Type
    p.BlurAmount = Me.BlurAmount
    p.Color = Me.Color
    p.Mode = Me.Mode
    p.Offset = Me.Offset
    p.Angle = Me.Angle
    p.CenterOffset = Me.CenterOffset
    p.Depth = Me.Depth
    Return p
  End Function

  Public Property Mode As GraphicsEffectMode
    Get
      Return GetProperty(MODE_PROPERTY).Value
    End Get
    Set(ByVal value As GraphicsEffectMode)
      GetProperty(MODE_PROPERTY).Value = value
    End Set
  End Property

  Public Property Offset As GraphicsVector2
    Get
      ' A missing stored value reads back as a new GraphicsVector2 instead of Nothing; Angle,
      ' CenterOffset and Color below use the same fallback.
      Dim v = GetProperty(OFFSET_PROPERTY).Value
      If v Is Nothing Then Return New GraphicsVector2()
      Return v
    End Get
    Set(ByVal value As GraphicsVector2)
      GetProperty(OFFSET_PROPERTY).Value = value
    End Set
  End Property

  Public Property Angle As GraphicsVector2
    Get
      Dim v = GetProperty(ANGLE_PROPERTY).Value
      If v Is Nothing Then Return New GraphicsVector2()
      Return CType(v, GraphicsVector2)
    End Get
    Set(ByVal value As GraphicsVector2)
      GetProperty(ANGLE_PROPERTY).Value = value
    End Set
  End Property

  Public Property CenterOffset As GraphicsVector2
    Get
      Dim v = GetProperty(CENTER_OFFSET_PROPERTY).Value
      If v Is Nothing Then Return New GraphicsVector2()
      Return CType(v, GraphicsVector2)
    End Get
    Set(ByVal value As GraphicsVector2)
      GetProperty(CENTER_OFFSET_PROPERTY).Value = value
    End Set
  End Property

  Public Property Type As GraphicsEffectType
    Get
      Return GetProperty(TYPE_PROPERTY).Value
    End Get
    Set(ByVal value As GraphicsEffectType)
      GetProperty(TYPE_PROPERTY).Value = value
    End Set
  End Property

  Public Property BlurAmount As Single
    Get
      Return GetProperty(BLUR_AMOUNT_PROPERTY).Value
    End Get
    Set(ByVal value As Single)
      GetProperty(BLUR_AMOUNT_PROPERTY).Value = value
    End Set
  End Property

  Public Property Color As ColorF
    Get
      Dim v = GetProperty(COLOR_PROPERTY).Value
      If v Is Nothing Then Return New ColorF
      Return CType(v, ColorF)
    End Get
    Set(ByVal value As ColorF)
      GetProperty(COLOR_PROPERTY).Value = value
    End Set
  End Property

  Public Property Depth As Single
    Get
      ' Depth is the only property here that goes through the base class's single-precision
      ' helpers instead of the raw Value.
      Return GetPropertySingle(DEPTH_PROPERTY)
    End Get
    Set(ByVal value As Single)
      SetPropertySingle(DEPTH_PROPERTY, value)
    End Set
  End Property

  Public Overrides Function ToString() As String
    Return Me.Type.ToString()
  End Function

  Public Overrides Function Clone() As Object
    ' The copy shares this effect's composition and receives every value through the ToProperties
    ' and FromProperties round trip.
    Dim E As New GraphicsEffect(m_Composition)
    Dim p = Me.ToProperties()
    E.FromProperties(p)
    Return E
  End Function
End Class

Public Structure GraphicsEffectProperties
  Public Type As GraphicsEffectType
  Public BlurAmount As Single
  Public Color As ColorF
  Public Offset As GraphicsVector2
  Public Mode As GraphicsEffectMode
  Public Angle As GraphicsVector2
  Public CenterOffset As GraphicsVector2
  Public Depth As Single

  ''' <summary>
  ''' Type is left at the enum's default value here; Angle starts at (30, 0) and Depth starts at
  ''' 0.5.
  ''' </summary>
  Public Shared Function Defaults() As GraphicsEffectProperties
    Dim ep As New GraphicsEffectProperties
    ep.BlurAmount = 0.0!
    ep.Color = ColorF.Black
    ep.Offset = GraphicsVector2.Zero
    ep.Mode = GraphicsEffectMode.Replace
    ep.Angle = New GraphicsVector2(30, 0)
    ep.CenterOffset = GraphicsVector2.Zero
    ep.Depth = 0.5!
    Return ep
  End Function
End Structure
