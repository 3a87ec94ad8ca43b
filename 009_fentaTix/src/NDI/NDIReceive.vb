' Connects to one NDI source and pulls frames from it. The constructor builds the native receiver
' from an NDISource's name, address and bandwidth flags. Receive then captures into m_Video,
' m_Audio and m_Metadata and wraps whichever one the capture reports. Send and SendTally push
' metadata and tally state back through the same instance, and DisposeInternal destroys it.
Namespace NDI
Public Class NDIReceive
    Inherits NDIBase

    Private m_Source As NDISource

    Public Sub New(s As NDISource, preferUYVY As Boolean)
        MyBase.New()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        m_Source = s
        Me.InitLibrary()
        Dim p_receive_existing As New NDIUnmanaged.NDIlib_recv_create_v3_t()
        If preferUYVY Then
            p_receive_existing.color_format = NDIUnmanaged.NDIlib_recv_color_format.NDIlib_recv_color_format_UYVY_BGRA
        Else
            p_receive_existing.color_format = NDIUnmanaged.NDIlib_recv_color_format.NDIlib_recv_color_format_BGRX_BGRA
        End If
        ' The two strings are allocated in unmanaged memory so the native struct can point at them
        ' during NDIlib_recv_create_v3.
        p_receive_existing.source_to_connect_to.p_ndi_name = NDIUnmanaged.CreateUTF8String(s.Name)
        p_receive_existing.source_to_connect_to.p_ip_address = NDIUnmanaged.CreateUTF8String(s.IPAddress)
        ' AudioOnly takes precedence; LowBandwidth is consulted only when AudioOnly is False.
        If s.AudioOnly Then
            p_receive_existing.bandwidth = NDIUnmanaged.NDIlib_recv_bandwidth_e.NDIlib_recv_bandwidth_audio_only
        Else
            If s.LowBandwidth Then
                p_receive_existing.bandwidth = NDIUnmanaged.NDIlib_recv_bandwidth_e.NDIlib_recv_bandwidth_lowest
            Else
                p_receive_existing.bandwidth = NDIUnmanaged.NDIlib_recv_bandwidth_e.NDIlib_recv_bandwidth_highest
            End If
        End If
        ' Fields are passed through as they arrive instead of being combined into interleaved
        ' frames. The receiver's own p_ndi_name stays zero, which selects the default name.
        p_receive_existing.allow_video_fields = True
        Me.m_Instance = NDIUnmanaged.NDIlib_recv_create_v3(p_receive_existing)
        ' The strings are freed as soon as the create call returns, and before the failure check,
        ' so they are released whether or not creation succeeded.
        NDIUnmanaged.FreeUTF8String(p_receive_existing.source_to_connect_to.p_ndi_name)
        NDIUnmanaged.FreeUTF8String(p_receive_existing.source_to_connect_to.p_ip_address)
        If Me.m_Instance = IntPtr.Zero Then
            Throw (New NDIException("Could not create NDI Receiver"))
        End If
    End Sub

    Public ReadOnly Property [Source] As NDISource
        Get
            Return m_Source
        End Get
    End Property

    ''' <summary>
    ''' Nothing is returned for a timeout, an error, an unknown type, or a reported frame with a
    ''' zero data pointer. A status change returns a frame carrying only the ConfigurationChange
    ''' type.
    ''' </summary>
    Public Function Receive(timeout_ms As Integer) As NDIFrame
        Me.Free()
        Dim r As NDIUnmanaged.NDIlib_frame_type_e = NDIUnmanaged.NDIlib_recv_capture_v2(Me.m_Instance, m_Video, m_Audio, m_Metadata, timeout_ms)
        Select Case r

            Case NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_audio
                If m_Audio.p_data <> IntPtr.Zero Then
                    ' FromStruct copies the pointer, not the samples, so the frame's data refers
                    ' to the capture buffer held in m_Audio.
                    Return NDIFrame.FromStruct(m_Audio)
                Else
                    Return Nothing
                End If


            Case NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_video
                If m_Video.p_data <> IntPtr.Zero Then
                    Return NDIFrame.FromStruct(m_Video)
                Else
                    Return Nothing
                End If


            Case NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_metadata
                If m_Metadata.p_data <> IntPtr.Zero Then
                    Return NDIFrame.FromStruct(m_Metadata)
                Else
                    Return Nothing
                End If

            Case NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_status_change
                Return NDIFrame.ConfigurationChange()

            Case Else
                Return Nothing
        End Select
    End Function

    Public Sub Send(f As NDIFrame)
        Dim s As NDIUnmanaged.NDIlib_metadata_frame_t
        ' Only metadata frames are sent; frames of any other type are ignored without error.
        Select Case f.type
            Case NDIFrameType.Metadata
                s = f.ToMetadataStruct()
                NDIUnmanaged.NDIlib_recv_send_metadata(Me.m_Instance, s)
        End Select
    End Sub

    Public Sub SendTally(program As Boolean, preview As Boolean)
        ' Both flags are sent together each time, so passing False clears a state that an earlier
        ' call set.
        Dim t As New NDIUnmanaged.NDIlib_tally_t()
        t.on_program = program
        t.on_preview = preview
        NDIUnmanaged.NDIlib_recv_set_tally(Me.m_Instance, t)
    End Sub

    Protected Overrides Sub DisposeInternal(h As IntPtr)
        NDIUnmanaged.NDIlib_recv_destroy(h)
    End Sub
End Class
End Namespace
