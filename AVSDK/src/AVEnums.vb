''' <summary>
''' Names that callers spell differently stand as aliases of one value.
''' </summary>
Public Enum AVChannelType
    Input = 0
    Output = 1
    Capture = Input
    AVChannelType_Forward = Input
End Enum

Public Enum AVFieldFormat
    Progressive = 0
    Interlaced = 1
    SegmentedFrames = 2
    None = Progressive
    AVFieldFormat_Progressive = Progressive
    AVFieldFormat_Interlaced = Interlaced
End Enum

Public Enum AVColorSpace
    ''' <summary>
    ''' YCbCr 4:2:2 (UYVY).
    ''' </summary>
    YUV = 0
    ''' <summary>
    ''' 32-bit BGRA.
    ''' </summary>
    RGB = 1
    AVColorSpace_NV12 = 2
    Video = YUV
    RGB32 = RGB
    AVColorSpace_YUV = YUV
    AVColorSpace_RGB = RGB
End Enum

Public Enum AVVideoConnector
    None = 0
    Auto
    SDI
    HDMI
    HDMI4K
    Component
    Composite
    SVideo
    VGA
    RGB
    YPrPb_SD
    AVVideoConnector_USB
    Undefined = None
    YPrPb = Component
    Separate = SVideo
End Enum

Public Enum AVAudioConnector
    Undefined = 0
    Embedded
    AES
    Analog
    Line
    Microphone
    AVAudioConnector_RCA
End Enum

''' <summary>
''' Bit flags a host passes to SetFlags; a plug-in names its own bits.
''' </summary>
<Flags>
Public Enum AVFlags
    None = 0
End Enum
