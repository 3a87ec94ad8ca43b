''' <summary>
''' One published network source. Video arrives as converted frames at the stride given, and audio as
''' planar 32-bit float, one block of samples per channel.
''' </summary>
Public MustInherit Class NetworkSendBase
    Implements IDisposable

    Private m_Disposed As Boolean

    ''' <summary>
    ''' An NDI sender for the platform, or an OMT sender when omt is True.
    ''' </summary>
    Public Shared Function Create(name As String, frameRate As Single, omt As Boolean) As NetworkSendBase
        If omt Then
            Return New OMTNetworkSend(name, frameRate)
        End If
        Return HAL.CreateNDI(name, frameRate)
    End Function

    Public MustOverride Function Connections() As Integer

    ''' <summary>
    ''' IntPtr.Zero means the image has not changed since the last frame.
    ''' </summary>
    Public MustOverride Sub SendVideo(data As IntPtr, sz As Size, stride As Integer, timestamp As Long)
    Public MustOverride Sub SendAudio(data As IntPtr, sampleRate As Integer, channels As Integer, samples As Integer, timestamp As Long)
    Public MustOverride Function GenerateVideoTimestamp() As Long
    Public MustOverride Function GenerateAudioTimestamp(sampleRate As Integer, samples As Integer) As Long

    Protected MustOverride Sub DisposeSender()

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_Disposed Then
            m_Disposed = True
            DisposeSender()
        End If
    End Sub

End Class

''' <summary>
''' NDI sending shared by the platform senders, which supply the native calls. A subclass creates
''' m_Instance in its constructor and sets the fixed fields of m_Frame.
''' </summary>
Public MustInherit Class NDISendBase
    Inherits NetworkSendBase

    ''' <summary>
    ''' Asks the NDI runtime to make the timecode itself.
    ''' </summary>
    Public Const NDIlib_send_timecode_synthesize As Long = Long.MaxValue

    Private Const FOURCC_UYVY As UInteger = &H59565955UI
    Private Const FOURCC_BGRA As UInteger = &H41524742UI

    Protected m_Instance As IntPtr
    Protected m_Frame As New NDIlib_video_frame_v2_t
    Private m_FrameRate As Single

    Public Sub New(name As String, frameRate As Single)
        m_FrameRate = frameRate
    End Sub

    Public MustOverride Function IsUYVY() As Boolean
    Protected MustOverride Function CreateInternal(ByRef p_create_settings As NDIlib_send_create_t) As IntPtr
    Protected MustOverride Sub DestroyInternal(p_instance As IntPtr)
    Protected MustOverride Function GetNoConnectionsInternal(p_instance As IntPtr, timeout_in_ms As UInteger) As UInteger
    Protected MustOverride Sub SendAudioInternal(p_instance As IntPtr, ByRef p_audio_data As NDIlib_audio_frame_v2_t)
    Protected MustOverride Sub SendVideoInternal(p_instance As IntPtr, ByRef p_video_data As NDIlib_video_frame_v2_t)

    ''' <summary>
    ''' The rate in thousandths: 30 gives 30000/1000 and 29.97 gives 29970/1000.
    ''' </summary>
    Protected Sub GetFrameRate(ByRef N As UInteger, ByRef D As UInteger)
        N = CUInt(Math.Round(m_FrameRate * 1000))
        D = 1000
    End Sub

    Public Overrides Function Connections() As Integer
        If m_Instance = IntPtr.Zero Then Return 0
        Return CInt(GetNoConnectionsInternal(m_Instance, 0))
    End Function

    ''' <summary>
    ''' An unchanged image is not sent again; receivers keep showing the last frame.
    ''' </summary>
    Public Overrides Sub SendVideo(data As IntPtr, sz As Size, stride As Integer, timestamp As Long)
        If m_Instance = IntPtr.Zero Or data = IntPtr.Zero Then Return
        m_Frame.FourCC = If(IsUYVY(), FOURCC_UYVY, FOURCC_BGRA)
        m_Frame.xres = sz.Width
        m_Frame.yres = sz.Height
        m_Frame.line_stride_in_bytes = stride
        m_Frame.timecode = timestamp
        m_Frame.p_data = data
        SendVideoInternal(m_Instance, m_Frame)
    End Sub

    Public Overrides Sub SendAudio(data As IntPtr, sampleRate As Integer, channels As Integer, samples As Integer, timestamp As Long)
        If m_Instance = IntPtr.Zero Then Return
        Dim a As New NDIlib_audio_frame_v2_t
        a.sample_rate = sampleRate
        a.no_channels = channels
        a.no_samples = samples
        a.timecode = timestamp
        a.p_data = data
        a.channel_stride_in_bytes = samples * 4
        SendAudioInternal(m_Instance, a)
    End Sub

    Protected Overrides Sub DisposeSender()
        If m_Instance <> IntPtr.Zero Then
            DestroyInternal(m_Instance)
            m_Instance = IntPtr.Zero
        End If
    End Sub

End Class
