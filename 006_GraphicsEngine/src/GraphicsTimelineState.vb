''' <summary>
''' None is zero, so an unset timeline state reads as None.
''' </summary>
Public Enum GraphicsTimelineState
    None
    Running
    Holding
    Stopped
End Enum
