''' <summary>
''' Pixel layout of a raw frame: planar I420, or NV12 with interleaved chroma.
''' </summary>
Public Enum FrameFormat
    I420 = 0
    NV12 = 1
End Enum
