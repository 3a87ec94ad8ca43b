#Region "Enums"
Public Enum GraphicsTextAlign As Integer
    Left = 0
    Center = 1
    Right = 2
    Justified = 3
End Enum

Public Enum GraphicsVerticalAlign As Integer
    Top = 0
    Center = 1
    Bottom = 2
End Enum

Public Enum GraphicsWordWrapping As Integer
    Wrap = 0
    ''' <summary>
    ''' NoWrap takes the next implicit value, 1.
    ''' </summary>
    NoWrap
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

End Enum

Public Enum GraphicsWrap
    Clamp
    Wrap
    Mirror
End Enum

#End Region
