''' <summary>
''' Describes a piece of geometry whose Type, stored as a named property that defaults to Plane,
''' picks a built-in vertex buffer unless a custom vertex description has been assigned.
''' CreateResource asks the composition's device for the matching vertex buffer.
''' </summary>
<GraphicsXMLAttribute("Geometry", True)> _
Public Class GraphicsGeometry : Inherits GraphicsResourceProperties
  Public Const TYPE_PROPERTY As String = "Type"
  Private m_CustomVertexDescription As GraphicsVertexDescription
  Public Property CustomVertexDescription As GraphicsVertexDescription
    Get
      Return m_CustomVertexDescription
    End Get
    Set(value As GraphicsVertexDescription)
      m_CustomVertexDescription = value
      ' Invalidate is called on every assignment, including assigning the same value or Nothing.
      Invalidate()
    End Set
  End Property

  Public Sub New(ByVal c As GraphicsCompositionBase)
    MyBase.New(c)
    AddProperty(TYPE_PROPERTY, GraphicsGeometryType.Plane)
  End Sub

  Public Property Type As GraphicsGeometryType
    Get
      Return GetProperty(TYPE_PROPERTY).Value
    End Get
    Set(ByVal value As GraphicsGeometryType)
      GetProperty(TYPE_PROPERTY).Value = value
    End Set
  End Property

  Protected Overrides Function CreateResource() As GraphicsResource
    ' A custom description takes precedence over Type; while it is set, Type has no effect on the
    ' buffer that is built.
    If m_CustomVertexDescription IsNot Nothing Then
      Return m_Composition.Device.CreateVertexBuffer(m_CustomVertexDescription)
    Else
      Select Case Me.Type
        Case GraphicsGeometryType.Cube
          Return m_Composition.Device.CreateVertexBuffer(GraphicsVertexBufferResource.CreateCube())
        Case GraphicsGeometryType.Triangle
          Return m_Composition.Device.CreateVertexBuffer(GraphicsVertexBufferResource.CreateTriangle())
        Case Else
          ' Plane, and any type not listed above, falls back to the plane buffer.
          Return m_Composition.Device.CreateVertexBuffer(GraphicsVertexBufferResource.CreatePlane())
      End Select
    End If

  End Function

  Public Overrides Function Clone() As Object
    ' Only Type is copied, so a clone of a geometry that has a custom description builds its
    ' buffer from Type instead.
    Dim g As New GraphicsGeometry(m_Composition)
    g.Type = Me.Type
    Return g
  End Function

  Public Overrides Function ToString() As String
    Return Me.Type.ToString()
  End Function

End Class
