''' <summary>
''' Plain enum, not marked Flags, with None as the zero default.
''' </summary>
Public Enum InvalidatedType
    None = 0
    Composition = 1
    Render = 2
End Enum
