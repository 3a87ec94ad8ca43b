''' <summary>
''' Holds where a text decoration goes and the brushes, stroke style and thickness it uses.
''' </summary>
Public Structure GraphicsTextDecorationProperties
    Public Location As GraphicsTextDecorationLocation
    Public FillBrush As GraphicsBrush
    Public StrokeBrush As GraphicsBrush
    Public StrokeStyle As GraphicsStrokeStyle
    Public StrokeThickness As Single
End Structure
