' Declares the NDI frame kinds and pixel-format FourCC codes as enums in the NDI namespace.
Namespace NDI
    Public Enum NDIFrameType
        None = 0
        Video = 1
        Audio = 2
        Metadata = 3
        [Error] = 4
        ConfigurationChange = 5
    End Enum
   
    Public Enum NDIFourCC As UInteger
        UYVY = &H59565955
        BGRA = &H41524742
        BGRX = &H58524742

    End Enum

End Namespace
