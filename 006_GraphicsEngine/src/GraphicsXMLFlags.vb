''' <summary>
''' Automatic values 0, 1 and 2 act as bits, so IncludeAll combines both as 3.
''' </summary>
<Flags>
Public Enum GraphicsXMLFlags
    None
    IncludeDefault
    IncludeAnimations
    IncludeAll = IncludeDefault Or IncludeAnimations
End Enum
