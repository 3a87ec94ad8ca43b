''' <summary>
''' Base class for video codecs. It keeps the bitrate and key-frame state shared by subclasses,
''' which implement Encode, Decode and Initialize, and a factory picks a subclass by name.
''' DoKeyFrame, which subclasses can call, honours ForceKeyFrame requests only after at least 30
''' calls since the last forced key frame.
''' </summary>
Public MustInherit Class WebRTCVideoCodec
    Inherits WebRTCBase

    Protected m_NeedKeyFrame As Boolean = False
    Protected m_ForceKeyFrame As Boolean = False
    Private m_FramesSinceLastForceKeyFrame As Integer = 0

    Private Const MIN_FRAMES_FORCEKEYFRAME As Integer = 30

    Protected m_Bitrate As Integer = 500

    Public MustOverride Function Decode(ByVal data As WebRTCData) As FrameBuffer
    Public MustOverride Function Encode(ByVal frame As UYVYBuffer) As WebRTCData
    Public MustOverride Sub Initialize(ByVal encode As Boolean)
    Public Function DecoderNeedsKeyFrame() As Boolean
        Return m_NeedKeyFrame
    End Function
    Public Sub SetBitrate(ByVal bitrate As Integer)
        m_Bitrate = bitrate
    End Sub
    Public Sub ForceKeyFrame()
        m_ForceKeyFrame = True
    End Sub

    Public Overridable ReadOnly Property Name As String
        Get
            Return "UNK"
        End Get
    End Property

    ''' <summary>
    ''' The counter increases on every call that does not give a key frame, and a request stays
    ''' pending until the counter reaches 30. For example, a request made when the counter is 10 is
    ''' honoured 20 calls later.
    ''' </summary>
    Protected Function DoKeyFrame() As Boolean
        If m_ForceKeyFrame And m_FramesSinceLastForceKeyFrame >= MIN_FRAMES_FORCEKEYFRAME Then
            m_ForceKeyFrame = False
            m_FramesSinceLastForceKeyFrame = 0
            Return True
        End If
        m_FramesSinceLastForceKeyFrame += 1
        Return False
    End Function

    Public Shared Function Create(ByVal codecName As String) As WebRTCVideoCodec

        ' Only the exact, case-sensitive names "VP8" and "H264" are accepted; any other name
        ' throws WebRTCException.
        Select Case codecName
            Case "VP8"
                Return New VP8Codec
            Case "H264"
                Return New OpenH264Codec
            Case Else
                Throw New WebRTCException(codecName & " not supported")
        End Select

    End Function

End Class
