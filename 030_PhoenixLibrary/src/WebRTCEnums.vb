''' <summary>
''' The colour format
''' </summary>
''' <remarks></remarks>
Public Enum FrameFormat
    ''' <summary>
    ''' Planar, full Y and quarter-sampled U and V
    ''' </summary>
    ''' <remarks></remarks>
    I420
    ''' <summary>
    ''' Semi planar, full Y and 8x8 interleaved U and V
    ''' </summary>
    ''' <remarks></remarks>
    NV12
End Enum
Public Enum PeerDirection
    ServerClient
    ClientServer
End Enum
''' <summary>
''' None is 0, so an unset field of this type reads as None.
''' </summary>
Public Enum WebRTCStreamType
    None
    Video = 10
    Audio = 20
End Enum
''' <summary>
''' None is 0, so an RTCP entry with no type set is not treated as PLI.
''' </summary>
Public Enum WebRTCRTCPType
    None
    PLI = 10 '' Picture loss indication
End Enum
