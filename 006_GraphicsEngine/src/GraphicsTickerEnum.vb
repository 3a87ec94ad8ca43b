''' <summary>
''' Values for the Direction and Type properties declared on IGraphicsTicker.
''' </summary>
Public Enum GraphicsTickerDirection
    Left
    Right
    Top
    Bottom
End Enum
Public Enum GraphicsTickerType
    Replace
    Add
End Enum
