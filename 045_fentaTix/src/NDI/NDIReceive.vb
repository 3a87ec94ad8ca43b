' Connects to one NDI source, pulls frames from it, and can send metadata and tally state back to
' that source. The constructor builds the native receiver from the NDISource settings and keeps
' its handle in m_Instance. Receive captures into the structs m_Video, m_Audio and m_Metadata and
' wraps whichever one matches the returned type in an NDIFrame. DisposeInternal destroys the
' receiver.
Namespace NDI
Public Class NDIReceive
    Inherits NDIBase

    Private m_Source As NDISource

    Public Sub New(ByVal s As NDISource, ByVal preferUYVY As Boolean)
        Dim w_timer As Stopwatch = Stopwatch.StartNew

        m_Source = s

        InitLibrary()
        Dim c As New NDIUnmanaged.NDIlib_recv_create_t
        ' UYVY is requested only when preferUYVY is set; otherwise video is requested as BGRA.
        If (preferUYVY) Then
            c.color_format = NDIUnmanaged.NDIlib_recv_color_format.NDIlib_recv_color_format_UYVY_BGRA
        Else
            c.color_format = NDIUnmanaged.NDIlib_recv_color_format.NDIlib_recv_color_format_BGRA_BGRA
        End If
        c.source_to_connect_to.p_ndi_name = NDIUnmanaged.CreateUTF8String(s.Name)
        c.source_to_connect_to.p_ip_address = NDIUnmanaged.CreateUTF8String(s.IPAddress)
        ' When both AudioOnly and LowBandwidth are set, AudioOnly takes precedence.
        If (s.AudioOnly) Then
            c.bandwidth = NDIUnmanaged.NDIlib_recv_bandwidth_e.NDIlib_recv_bandwidth_audio_only
        ElseIf (s.LowBandwidth) Then
            c.bandwidth = NDIUnmanaged.NDIlib_recv_bandwidth_e.NDIlib_recv_bandwidth_lowest
        Else
            c.bandwidth = NDIUnmanaged.NDIlib_recv_bandwidth_e.NDIlib_recv_bandwidth_highest
        End If
        c.allow_video_fields = True


        m_Instance = NDIUnmanaged.NDIlib_recv_create2(c)

        ' The name and address strings are freed right after the create call and before the
        ' zero-handle check, so they are released whether or not creation succeeded.
        NDIUnmanaged.FreeUTF8String(c.source_to_connect_to.p_ndi_name)
        NDIUnmanaged.FreeUTF8String(c.source_to_connect_to.p_ip_address)

        If (m_Instance = IntPtr.Zero) Then Throw New NDIException("Could not create NDI Receiver")


    End Sub

    Public ReadOnly Property Source As NDISource
        Get
            Return m_Source
        End Get
    End Property

    Public Function Receive(ByVal timeout_ms As Integer) As NDIFrame
        Free()

        ' timeout_ms goes straight to the native capture, and the returned type decides which of
        ' the three structs is read.
        Dim type As NDIUnmanaged.NDIlib_frame_type_e = NDIUnmanaged.NDIlib_recv_capture(m_Instance, m_Video, m_Audio, m_Metadata, timeout_ms)

        If (type = NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_audio) Then
            If (m_Audio.p_data <> IntPtr.Zero) Then
                Return NDIFrame.FromStruct(m_Audio)
            End If
        ElseIf (type = NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_video) Then
            If (m_Video.p_data <> IntPtr.Zero) Then
                Return NDIFrame.FromStruct(m_Video)
            End If
        ElseIf (type = NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_metadata) Then
            If (m_Metadata.p_data <> IntPtr.Zero) Then
                Return NDIFrame.FromStruct(m_Metadata)
            End If
        End If

        ' A timeout, any other frame type, or a matching struct with a zero data pointer all
        ' return Nothing, so callers must check for it.
        Return Nothing
    End Function

    Public Sub Send(ByVal f As NDIFrame)
        ' Only metadata frames are sent back to the source; this method ignores video and audio
        ' frames.
        Select Case (f.type)
            Case NDIFrameType.Metadata
                Dim meta As NDIUnmanaged.NDIlib_metadata_frame_t = f.ToMetadataStruct
                NDIUnmanaged.NDIlib_recv_send_metadata(m_Instance, meta)
        End Select
    End Sub

    Public Sub SendTally(ByVal program As Boolean, ByVal preview As Boolean)
        Dim t As New NDIUnmanaged.NDIlib_tally_t
        t.on_program = program
        t.on_preview = preview
        NDIUnmanaged.NDIlib_recv_set_tally(m_Instance, t)
    End Sub

    Protected Overrides Sub DisposeInternal(ByVal h As IntPtr)
        NDIUnmanaged.NDIlib_recv_destroy(h)
    End Sub
End Class
End Namespace
