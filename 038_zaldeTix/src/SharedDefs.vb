''' <summary>
''' Defines shared enums and option structures for frame types, pixel and audio formats, media
''' state, SRT connections and transport-stream settings. Several enums assign explicit values with
''' gaps, so their raw numbers are not consecutive.
''' </summary>
Public Enum VCFrameType
    Video
    Audio
    Unknown
End Enum

Public Enum VCVideoFormat
    None
    UYVY
    YUY2
    NV12
    RGB32
    ARGB32
    ''' <summary>
    ''' Explicit numbering resumes here: YUV422P10 is 8, not 6, while ARGB32 stays 5.
    ''' </summary>
    YUV422P10 = 8
    D3D9Surface = 20
    D3D11Texture = 30
    H264 = 100
    HEVC = 110
    AV1 = 120
    VMX1 = 200
    Unknown = 1000
End Enum

Public Enum VCAudioFormat
    None
    PCM16
    PCM16P
    PCM32
    PCM32P
    Float32
    Float32P
    AAC = 100
    Unknown = 1000
End Enum

Public Enum VCColorSpace
    BT709
    BT601
    BT2020
End Enum

Public Enum VCLoggingSeverity
    Info
    Warning
    [Error]
End Enum

''' <summary>
''' No member has the value 1; a raw 1 converts without error but matches none of these names.
''' </summary>
Public Enum VCMediaState
    Running = 0
    Stopped = 2
    Completed = 3
End Enum

Public Enum VCProResProfile
    LT = 1
    Standard = 2
    HQ = 3
End Enum

Public Enum VCSourceStatus
    OK
    EOF
End Enum

Public Enum MPEG4AudioObjectType
    Null
    AACMain
    AACLC
    AACSSR
    AACLTP
End Enum

Public Enum SRTConnectFlags
    None
    Rendezvous
End Enum

Public Enum SRTConnectionType
    Listener
    Caller
    Rendezvous
End Enum

Public Structure SRTOptions
    Public Passphrase As String
    Public KeyLengthBytes As Integer
    Public Latency As Integer
    Public ReceiveBuffer As Integer
    Public SendBuffer As Integer
    Public DecodeDelay As Long
    Public StreamID As String
    Public AudioTrack As Integer
End Structure

Public Structure SRTConnectOptions
    Public Flags As SRTConnectFlags
    Public LocalEndPoint As System.Net.IPEndPoint
    Public Options As SRTOptions
End Structure

Public Enum TSCodec
    None = 0
    H264 = 10
    HEVC = 12
    AV1 = 14
    AAC = 20
End Enum

''' <summary>
''' OutputSRT shares bit 1 with CBR and PacketInput shares bit 2 with FMP4, so HasFlag(OutputSRT) is
''' true whenever CBR is set; CBR Or FMP4 equals 3.
''' </summary>
<Flags>
Public Enum TSFormatFlags
    None = 0
    CBR = 1
    FMP4 = 2
    OutputSRT = CBR
    PacketInput = FMP4
End Enum

Public Enum TSPacketState
    None
    Header
    KeyFrame
End Enum
