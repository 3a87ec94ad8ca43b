Public Enum NDIFourCC As UInt32
    ' The NDI FourCC codes
    UYVY = 1498831189
    ''' <summary>
    ''' Each value packs its name's four ASCII letters, first letter lowest: BGRA is 0x41524742.
    ''' </summary>
    BGRA = 1095911234
    BGRX = 1481787202
End Enum

Public Enum NDIFrameType
    ' NDI frame type.
    None
    Video
    Audio
    Metadata
    [Error]
    ConfigurationChange
End Enum
