''' <summary>
''' Represents one gradient stop, a position and a color kept as named properties, which can be
''' built in one call through Create and copied through Clone.
''' </summary>
<GraphicsXMLAttribute("GradientStop", True)> _
Public Class GraphicsGradientStop : Inherits GraphicsProperties : Implements ICloneable
  Public Const POSITION_PROPERTY As String = "Position"
  Public Const COLOR_PROPERTY As String = "Color"

  Public Sub New()
    ' CSng keeps the stored default a Single, which matches the type that the Position getter
    ' returns.
    AddProperty(POSITION_PROPERTY, CSng(0))
    AddProperty(COLOR_PROPERTY, ColorF.Transparent)
  End Sub

  Public Shared Function Create(ByVal pos As Single, ByVal col As ColorF) As GraphicsGradientStop
    Dim gs As New GraphicsGradientStop()
    gs.Position = pos
    gs.Color = col
    Return gs
  End Function

  Public Property Position As Single
    Get
      Return GetProperty(POSITION_PROPERTY).Value
    End Get
    Set(ByVal value As Single)
      GetProperty(POSITION_PROPERTY).Value = value
    End Set
  End Property

  Public Property Color As ColorF
    Get
      Dim v = GetProperty(COLOR_PROPERTY).Value
      ' A missing stored color reads back as a new ColorF instead of Nothing.
      If v Is Nothing Then Return New ColorF
      Return CType(v, ColorF)
    End Get
    Set(ByVal value As ColorF)
      GetProperty(COLOR_PROPERTY).Value = value
    End Set
  End Property

  Public Function Clone() As Object Implements System.ICloneable.Clone
    ' The copy is built with the parameterless constructor, so it needs no composition and
    ' receives both values through the setters.
    Dim gs As New GraphicsGradientStop
    gs.Position = Me.Position
    gs.Color = Me.Color
    Return gs
  End Function
End Class
