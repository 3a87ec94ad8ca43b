''' <summary>
''' A bundle of transform vectors; as a structure, assignment copies all six fields.
''' </summary>
Public Structure GraphicsTransformProperties

    Public Pan As GraphicsVector
    Public Scale As GraphicsVector
    Public OwnerScale As GraphicsVector
    Public Rotate As GraphicsVector
    Public RotateOrigin As GraphicsVector
    Public CenterOffset As GraphicsVector

End Structure
