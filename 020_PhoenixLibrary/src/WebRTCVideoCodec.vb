''' <summary>
''' Base class for video codecs; Create builds VP8Codec for "VP8" and OpenH264Codec for "H264" and
''' throws for any other name. Subclasses implement Initialize, Encode and Decode. SetBitrate only
''' stores the value, which defaults to 500. ForceKeyFrame only sets a flag. The protected
''' DoKeyFrame grants that flag only after at least 30 calls since the last forced key frame; calls
''' that do not grant increment the count. Example: starting from 0, calls 1 to 30 return False and
''' the 31st returns True if a request is pending.
''' </summary>
Public MustInherit Class WebRTCVideoCodec
    Inherits WebRTCBase

    Public MustOverride Sub Initialize(encode As Boolean)
    Protected m_NeedKeyFrame As Boolean = False
    Public MustOverride Function Encode(frame As UYVYBuffer) As WebRTCData
    Public MustOverride Function Decode(data As WebRTCData) As FrameBuffer

    Public Function DecoderNeedsKeyFrame() As Boolean
        Return m_NeedKeyFrame
    End Function

    Public Sub SetBitrate(bitrate As Integer)
        m_Bitrate = bitrate
    End Sub

    Protected m_ForceKeyFrame As Boolean = False
    Private m_FramesSinceLastForceKeyFrame As Integer = 0
    Private Const MIN_FRAMES_FORCEKEYFRAME As Integer = 30
    Protected m_Bitrate As Integer = 500

    Public Sub ForceKeyFrame()
        m_ForceKeyFrame = True
    End Sub

    Public Overridable ReadOnly Property Name As String
        Get
            Return "UNK"
        End Get
    End Property

    Protected Function DoKeyFrame() As Boolean
        If (m_ForceKeyFrame And (m_FramesSinceLastForceKeyFrame >= MIN_FRAMES_FORCEKEYFRAME)) Then
            m_ForceKeyFrame = False
            m_FramesSinceLastForceKeyFrame = 0
            Return True
        Else
            m_FramesSinceLastForceKeyFrame += 1
            Return False
        End If
    End Function

    Public Shared Function Create(codecName As String) As WebRTCVideoCodec
        Select Case codecName
            Case "VP8"
                Return New VP8Codec()
            Case "H264"
                Return New OpenH264Codec()
            Case Else
                Throw New WebRTCException(codecName + " not supported")
        End Select
    End Function
End Class
