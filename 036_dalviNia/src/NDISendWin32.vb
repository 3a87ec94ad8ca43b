''' <summary>
''' Sends NDI on Windows through the NDI runtime (Processing.NDI.Lib.dll, found in ndi\x64 after
''' HAL.LoadLibraries). Frames are UYVY, as Win32Utils converts them.
''' </summary>
Public Class NDISendWin32
    Inherits NDISendBase

    Private m_Name As IntPtr

    Public Sub New(name As String, frameRate As Single)
        MyBase.New(name, frameRate)

        Dim ndiSend As New NDIlib_send_create_t()
        ' With both clocks on, the NDI runtime paces send calls to the frame rate and the audio
        ' sample rate.
        ndiSend.clock_audio = True
        ndiSend.clock_video = True
        ' The UTF-8 copy must outlive the create call, so it is kept in m_Name and freed in
        ' DestroyInternal.
        m_Name = CreateUTF8String(name)
        ndiSend.p_ndi_name = m_Name
        ' The base class later checks m_Instance for zero in Connections, SendVideo, SendAudio and
        ' DisposeSender.
        m_Instance = CreateInternal(ndiSend)

        ' The frame rate is written straight into the reused frame; 59.94 becomes 59940/1000.
        GetFrameRate(m_Frame.frame_rate_N, m_Frame.frame_rate_D)
        m_Frame.frame_format_type = NDIlib_frame_format_type_e.NDIlib_frame_format_type_progressive
    End Sub

    Public Overrides Function IsUYVY() As Boolean
        Return True
    End Function

    Protected Overrides Function CreateInternal(ByRef p_create_settings As NDIlib_send_create_t) As IntPtr
        Return NDIlib_send_create(p_create_settings)
    End Function

    Protected Overrides Sub DestroyInternal(p_instance As IntPtr)
        NDIlib_send_destroy(p_instance)
        ' The name is freed only after the sender that was created with it is destroyed.
        FreeUTF8String(m_Name)
        m_Name = IntPtr.Zero
    End Sub

    Protected Overrides Function GetNoConnectionsInternal(p_instance As IntPtr, timeout_in_ms As UInteger) As UInteger
        Return NDIlib_send_get_no_connections(p_instance, timeout_in_ms)
    End Function

    Protected Overrides Sub SendAudioInternal(p_instance As IntPtr, ByRef p_audio_data As NDIlib_audio_frame_v2_t)
        NDIlib_send_send_audio_v2(p_instance, p_audio_data)
    End Sub

    Protected Overrides Sub SendVideoInternal(p_instance As IntPtr, ByRef p_video_data As NDIlib_video_frame_v2_t)
        NDIlib_send_send_video_v2(p_instance, p_video_data)
    End Sub

    Public Overrides Function GenerateAudioTimestamp(sampleRate As Integer, samples As Integer) As Long
        ' Both timestamp methods ignore their arguments and return Long.MaxValue, so the runtime
        ' fills in every timecode.
        Return NDIlib_send_timecode_synthesize
    End Function

    Public Overrides Function GenerateVideoTimestamp() As Long
        Return NDIlib_send_timecode_synthesize
    End Function

End Class
