''' <summary>
''' A vertex with position, texture coordinate and normal, plus a topology enum where Simple aliases
''' TriangleList.
''' </summary>
Public Structure GraphicsVertex

    Public Position As GraphicsVector
    Public Texture As GraphicsVector2
    Public Normal As GraphicsVector

End Structure

Public Enum GraphicsVertexType
    TriangleStrip
    TriangleList
    Simple = TriangleList
End Enum
