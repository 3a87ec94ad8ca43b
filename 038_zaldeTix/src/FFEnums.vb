''' <summary>
''' Error codes and sample formats for an FFmpeg-based wrapper. FF_OK is zero and every error is
''' negative, grouped in bands per subsystem.
''' </summary>
Public Enum FFMPEGError
    FF_OK = 0
    FF_CODEC_NOT_FOUND = -10
    FF_CODEC_CONTEXT_ERROR = -20
    FF_CODEC_WRITE_ERROR = -30
    FF_CODEC_READ_ERROR = -40
    FF_CODEC_NOT_ACCEPTING_INPUT = -44
    FF_CODEC_NOT_OPEN = -45
    FF_CODEC_OPEN_ERROR = -46
    FF_FORMAT_CONTEXT_ERROR = -100
    FF_FORMAT_NOT_FOUND = -101
    FF_FORMAT_WRITE_ERROR = -102
    FF_FORMAT_FIND_STREAM_ERROR = -103
    FF_FORMAT_READ_ERROR = -104
    FF_IO_CONTEXT_ERROR = -200
    FF_SCALER_ERROR = -400
    FF_DEVICE_ERROR = -450
    FF_EOF = -300
End Enum

''' <summary>
''' Names ending in P are the planar forms of the packed format listed just before them.
''' </summary>
Public Enum FFSampleFormat
    None = 0
    U8 = 1
    U8P = 2
    S16 = 3
    S16P = 4
    S32 = 5
    S32P = 6
    F32 = 7
    F32P = 8
End Enum
