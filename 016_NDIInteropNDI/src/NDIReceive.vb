''' <summary>
''' Wraps a native NDI receiver connected to one NDISource, created in the constructor from the
''' source's name, address and bandwidth flags, and destroyed through the inherited handle in
''' DisposeInternal. Receive polls that handle for one frame at a time. It captures into the video,
''' audio and metadata structs inherited from NDIBase, so those fields are shared across calls, and
''' the inherited Free runs before each capture. Outgoing traffic is limited to metadata and tally:
''' SendMetaData builds a temporary metadata frame and passes it to Send, and SendTally reports
''' program and preview state.
''' </summary>
Public Class NDIReceive
    Inherits NDIBase

    Private m_Source As NDISource

    Public Sub New(s As NDISource, preferUYVY As Boolean)
        m_Source = s
        InitLibrary()
        Dim r As New NDIUnmanaged.NDIlib_recv_create_v3_t
        ' preferUYVY requests UYVY_BGRA; otherwise BGRX_BGRA is requested.
        If preferUYVY Then
            r.color_format = NDIUnmanaged.NDIlib_recv_color_format.NDIlib_recv_color_format_UYVY_BGRA
        Else
            r.color_format = NDIUnmanaged.NDIlib_recv_color_format.NDIlib_recv_color_format_BGRX_BGRA
        End If
        r.source_to_connect_to.p_ndi_name = NDIUnmanaged.CreateUTF8String(s.Name)
        r.source_to_connect_to.p_ip_address = NDIUnmanaged.CreateUTF8String(s.IPAddress)
        ' AudioOnly takes precedence over LowBandwidth, so a source with both flags set gets
        ' audio_only. Only a source that is not audio-only chooses between lowest and highest.
        If s.AudioOnly Then
            r.bandwidth = NDIUnmanaged.NDIlib_recv_bandwidth_e.NDIlib_recv_bandwidth_audio_only
        Else
            If s.LowBandwidth Then
                r.bandwidth = NDIUnmanaged.NDIlib_recv_bandwidth_e.NDIlib_recv_bandwidth_lowest
            Else
                r.bandwidth = NDIUnmanaged.NDIlib_recv_bandwidth_e.NDIlib_recv_bandwidth_highest
            End If
        End If
        r.allow_video_fields = True

        m_Instance = NDIUnmanaged.NDIlib_recv_create_v3(r)
        ' Both UTF-8 buffers are released right after the create call and before the handle is
        ' checked, so they are not leaked when the exception below is thrown. A null IPAddress
        ' gives a zero pointer, which FreeUTF8String skips.
        NDIUnmanaged.FreeUTF8String(r.source_to_connect_to.p_ndi_name)
        NDIUnmanaged.FreeUTF8String(r.source_to_connect_to.p_ip_address)
        If m_Instance = IntPtr.Zero Then
            Throw New NDIException("Could not create NDI Receiver")
        End If
    End Sub

    Public ReadOnly Property Source As NDISource
        Get
            Return m_Source
        End Get
    End Property

    Public Function Receive(timeout_ms As Integer) As NDIFrame
        Free()
        ' A frame is wrapped only if it has a known type and a non-zero data pointer. A timeout, a
        ' none or error result, or a typed frame with empty data falls through to Nothing. A
        ' status change carries no payload and returns a configuration-change marker instead.
        Select Case NDIUnmanaged.NDIlib_recv_capture_v2(m_Instance, m_Video, m_Audio, m_Metadata, timeout_ms)
            Case NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_audio
                If m_Audio.p_data <> IntPtr.Zero Then
                    Return NDIFrame.FromStruct(m_Audio)
                End If
            Case NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_video
                If m_Video.p_data <> IntPtr.Zero Then
                    Return NDIFrame.FromStruct(m_Video)
                End If
            Case NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_metadata
                If m_Metadata.p_data <> IntPtr.Zero Then
                    Return NDIFrame.FromStruct(m_Metadata)
                End If
            Case NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_status_change
                Return NDIFrame.ConfigurationChange()
        End Select
        Return Nothing
    End Function

    ' Receiver sends only Metadata frame
    Public Sub Send(f As NDIFrame)
        ' Audio or video frames passed here are dropped without error.
        Select Case f.type
            Case NDIFrameType.Metadata
                Dim x = f.ToMetadataStruct()
                NDIUnmanaged.NDIlib_recv_send_metadata(m_Instance, x)
        End Select
    End Sub

    Public Sub SendTally(program As Boolean, preview As Boolean)
        Dim t As New NDIUnmanaged.NDIlib_tally_t
        t.on_program = program
        t.on_preview = preview
        NDIUnmanaged.NDIlib_recv_set_tally(m_Instance, t)
    End Sub

    Public Sub SendMetaData(xml As String)
        If Not String.IsNullOrEmpty(xml) Then
            Dim frame As New NDIFrame
            frame.type = NDIFrameType.Metadata
            ' A trailing NUL is appended so the native side sees a terminated string, and length
            ' counts that NUL: "<a/>" gives 4 bytes plus 1, so length is 5. Null or empty xml
            ' sends nothing.
            Dim d As Byte() = System.Text.Encoding.UTF8.GetBytes(xml & vbNullChar)
            frame.data = Runtime.InteropServices.Marshal.AllocHGlobal(d.Length)
            Try
                Runtime.InteropServices.Marshal.Copy(d, 0, frame.data, d.Length)
                frame.length = CUInt(d.Length)
                Send(frame)
            Finally
                ' The unmanaged copy is freed once Send returns or throws, so the buffer lives
                ' only for the duration of the native send.
                Runtime.InteropServices.Marshal.FreeHGlobal(frame.data)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' h is the handle held by the base class, and destroying it ends the connection to the source.
    ''' </summary>
    Protected Overrides Sub DisposeInternal(h As IntPtr)
        NDIUnmanaged.NDIlib_recv_destroy(h)
    End Sub
End Class
