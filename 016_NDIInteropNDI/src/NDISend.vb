''' <summary>
''' Publishes an NDI source under a given name and sends audio, video and metadata frames to
''' connected receivers. The constructor creates the native sender and decides once, from the CPU's
''' SSSE3 flag, whether video may be sent, and Send checks that flag for every video frame. Receive
''' reads metadata sent back by receivers into the inherited metadata struct, and Connections
''' reports how many receivers are attached.
''' </summary>
Public Class NDISend
    Inherits NDIBase

    Private m_VideoEnabled As Boolean = True

    Public Sub New(name As String)
        InitLibrary()

        Dim d As New NDIUnmanaged.NDIlib_send_create_t
        ' The name buffer is freed right after the create call and before the handle check, so it
        ' is not leaked when construction throws.
        d.p_ndi_name = NDIUnmanaged.CreateUTF8String(name)
        m_Instance = NDIUnmanaged.NDIlib_send_create(d)
        NDIUnmanaged.FreeUTF8String(d.p_ndi_name)
        If m_Instance = IntPtr.Zero Then
            Throw New NDIException("Could not create NDI Send instance")
        End If

        ' is there any SSE Flags ?
        If Not CpuID.GetSSEFlags().SSSE3 Then
            ' Without SSSE3, Send drops every video frame without notice, while audio and metadata
            ' are still sent.
            m_VideoEnabled = False
        End If
    End Sub

    Public Sub SetConnectionMetadata(xml As String)
        ' Clearing first makes each call replace the connection metadata instead of adding to it.
        ' A null xml becomes a single NUL byte with length 1.
        NDIUnmanaged.NDIlib_send_clear_connection_metadata(m_Instance)
        Dim f As New NDIUnmanaged.NDIlib_metadata_frame_t
        Dim _tempBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(xml & vbNullChar)
        f.length = CUInt(_tempBytes.Length)
        f.p_data = Runtime.InteropServices.Marshal.AllocHGlobal(_tempBytes.Length)
        Try
            Runtime.InteropServices.Marshal.Copy(_tempBytes, 0, f.p_data, CInt(f.length))
            NDIUnmanaged.NDIlib_send_add_connection_metadata(m_Instance, f)
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(f.p_data)
        End Try
    End Sub

    Public Sub Send(f As NDIFrame)
        Select Case f.type
            Case NDIFrameType.Audio
                Dim audio = f.ToAudioStruct
                NDIUnmanaged.NDIlib_send_send_audio_v2(m_Instance, audio)
            Case NDIFrameType.Video
                If m_VideoEnabled Then
                    Dim video = f.ToVideoStruct()
                    NDIUnmanaged.NDIlib_send_send_video_v2(m_Instance, video)
                End If
            Case NDIFrameType.Metadata
                Dim tt = f.ToMetadataStruct()
                NDIUnmanaged.NDIlib_send_send_metadata(m_Instance, tt)
        End Select
    End Sub

    Public Function Receive(timeout_ms As Integer) As NDIFrame
        Free()
        ' timeout_ms must not be negative, because CUInt throws OverflowException for values below
        ' zero. Only a metadata frame with data is returned; any other result gives Nothing.
        Dim tt = NDIUnmanaged.NDIlib_send_capture(m_Instance, m_Metadata, CUInt(timeout_ms))
        If tt = NDIUnmanaged.NDIlib_frame_type_e.NDIlib_frame_type_metadata AndAlso m_Metadata.p_data <> IntPtr.Zero Then
            Return NDIFrame.FromStruct(m_Metadata)
        End If
        Return Nothing
    End Function

    Public Function Connections() As Integer
        Return CInt(NDIUnmanaged.NDIlib_send_get_no_connections(m_Instance, 0))
    End Function

    Protected Overrides Sub DisposeInternal(h As IntPtr)
        NDIUnmanaged.NDIlib_send_destroy(h)
    End Sub
End Class
