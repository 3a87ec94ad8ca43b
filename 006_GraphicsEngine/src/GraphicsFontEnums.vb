#Region "Enums"
' Other parts' names for a value are declared before the engine's own, so that the value's name
' reads as the engine's.
Public Enum GraphicsTextAlign As Integer
    AlignLeft = 0
    Left = 0
    Center = 1
    Right = 2
    Justified = 3
    Justify = Justified
    AlignCenter = Center
    AlignRight = Right
    AlignJustify = Justified
End Enum

Public Enum GraphicsVerticalAlign As Integer
    Top = 0
    Center = 1
    Middle = Center
    Bottom = 2
End Enum

Public Enum GraphicsWordWrapping As Integer
    [On] = 0
    Wrap = 0
    ''' <summary>
    ''' NoWrap takes the next implicit value, 1.
    ''' </summary>
    NoWrap
    Off = NoWrap
End Enum

''' <summary>
''' Powers of two combine: Uppercase Or SingleLine is 3, meaning both effects.
''' </summary>
<Flags()>
Public Enum GraphicsTextEffect
    None = 0
    Uppercase = 1
    SingleLine = 2
End Enum

Public Enum GraphicsTextDecorationLocation

    Underline = 0
    Strikethrough = 1
    LineThrough = Strikethrough
    Strikeout = Strikethrough

End Enum

Public Enum GraphicsWrap
    Clamp
    Wrap
    Mirror
    Tile = Wrap
End Enum

#End Region
