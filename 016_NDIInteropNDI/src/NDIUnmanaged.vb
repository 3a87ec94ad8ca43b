Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text

''' <summary>
''' Skips the runtime's unmanaged-code permission check on each call into these members, which cuts
''' per-call cost but means no such check is made for any caller.
''' </summary>
<System.Security.SuppressUnmanagedCodeSecurity()> _
Public Class NDIUnmanaged

#Region "Consts from DLL"
    ''' <summary>
    ''' The library is found by name on the normal DLL search path on first use. A missing file, or
    ''' one built for the other bitness, fails at the first call with DllNotFoundException or
    ''' BadImageFormatException, not when the assembly loads.
    ''' </summary>
    Public Const DLL_PATH As String = "Processing.NDI.Lib.dll"
#End Region

#Region "DLL Methods"

    ''' <summary>
    ''' Every import uses Cdecl to match the native exports. ByRef structures are passed as a
    ''' pointer to a copy laid out as declared below.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_find_create_v2", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_find_create_v2(ByRef p_create_settings As NDIlib_find_create_t) As IntPtr
    End Function
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_find_destroy", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_find_destroy(pinstance As IntPtr)
    End Sub
    ''' <summary>
    ''' p_no_sources receives the element count. Entries in the returned block are
    ''' Marshal.SizeOf(NDIlib_source_t) bytes apart.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_find_get_current_sources", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_find_get_current_sources(pinstance As IntPtr, ByRef p_no_sources As Integer) As IntPtr
    End Function

    <DllImport(DLL_PATH, EntryPoint:="NDIlib_send_create", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_send_create(ByRef p_create_settings As NDIlib_send_create_t) As IntPtr
    End Function
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_send_destroy", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_destroy(p_instance As IntPtr)
    End Sub
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_send_send_video_v2", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_send_video_v2(p_instance As IntPtr, ByRef p_video_data As NDIlib_video_frame_v2_t)
    End Sub
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_send_send_metadata", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_send_metadata(p_instance As IntPtr, ByRef p_meta_data As NDIlib_metadata_frame_t)
    End Sub
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_send_send_audio_v2", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_send_audio_v2(p_instance As IntPtr, ByRef p_audio_data As NDIlib_audio_frame_v2_t)
    End Sub
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_send_clear_connection_metadata", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_clear_connection_metadata(p_instance As IntPtr)
    End Sub
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_send_add_connection_metadata", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_add_connection_metadata(p_instance As IntPtr, ByRef p_meta_data As NDIlib_metadata_frame_t)
    End Sub
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_send_capture", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_send_capture(p_instance As IntPtr, ByRef p_meta_data As NDIlib_metadata_frame_t, timeout_in_ms As UInteger) As NDIFrameType
    End Function
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_send_get_no_connections", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_send_get_no_connections(p_instance As IntPtr, timeout_in_ms As UInteger) As UInteger
    End Function
    ''' <summary>
    ''' U1 marshals the return as a one-byte C++ bool. The default Boolean marshalling reads four
    ''' bytes as a Win32 BOOL and could see stray upper bytes as True.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_send_get_tally", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_send_get_tally(p_instance As IntPtr, ByRef p_tally As NDIlib_tally_t, timeout_in_ms As UInteger) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport(DLL_PATH, EntryPoint:="NDIlib_recv_create_v2", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_create_v2(ByRef p_create_settings As NDIlib_recv_create_t) As IntPtr
    End Function
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_recv_create_v3", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_create_v3(ByRef p_create_settings As NDIlib_recv_create_v3_t) As IntPtr
    End Function
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_recv_destroy", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_recv_destroy(p_instance As IntPtr)
    End Sub
    ''' <summary>
    ''' Unlike the send-side imports, the timeout here is signed. Fill only structures that have
    ''' already been freed, because the library writes new pointers into all three.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_recv_capture_v2", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_capture_v2(p_instance As IntPtr, ByRef p_video_data As NDIlib_video_frame_v2_t, ByRef p_audio_dat As NDIlib_audio_frame_v2_t, ByRef p_meta_data As NDIlib_metadata_frame_t, timeout_in_ms As Integer) As NDIlib_frame_type_e
    End Function
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_recv_free_video_v2", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_recv_free_video_v2(p_instance As IntPtr, ByRef p_video_data As NDIlib_video_frame_v2_t)
    End Sub
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_recv_free_audio_v2", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_recv_free_audio_v2(p_instance As IntPtr, ByRef p_audio_data As NDIlib_audio_frame_v2_t)
    End Sub
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_recv_free_metadata", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_recv_free_metadata(p_instance As IntPtr, ByRef p_meta_data As NDIlib_metadata_frame_t)
    End Sub
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_recv_send_metadata", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_send_metadata(p_instance As IntPtr, ByRef p_meta_data As NDIlib_metadata_frame_t) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    <DllImport(DLL_PATH, EntryPoint:="NDIlib_recv_set_tally", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_set_tally(p_instance As IntPtr, ByRef p_tally As NDIlib_tally_t) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport(DLL_PATH, EntryPoint:="NDIlib_version", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_version() As IntPtr
    End Function

#End Region

#Region "Methods"
    ''' <summary>
    ''' This is the first native call for many callers, so a load failure of the DLL surfaces here.
    ''' </summary>
    Public Shared Function GetVersion() As String
        Return GetUTF8String(NDIlib_version())
    End Function

    ''' <summary>
    ''' Reads at most 4096 bytes. A longer string is cut at byte 4096, and a multi-byte UTF-8
    ''' character split there decodes as a replacement character. A null pointer gives Nothing; a
    ''' pointer to a zero byte gives "". For example, bytes 43 61 6D 00 give "Cam".
    ''' </summary>
    Public Shared Function GetUTF8String(p As IntPtr) As String
        If p = IntPtr.Zero Then
            Return Nothing
        End If
        Using B As New MemoryStream
            For i As Integer = 0 To 4095
                Dim v = Marshal.ReadByte(p, i)
                If v = 0 Then Exit For
                B.WriteByte(v)
            Next
            Return System.Text.Encoding.UTF8.GetString(B.ToArray)
        End Using
    End Function

    ''' <summary>
    ''' The caller owns the result and must release it with FreeUTF8String. For example, "é" encodes
    ''' to 2 bytes, so 3 are allocated including the terminator. Nothing allocates nothing and
    ''' returns IntPtr.Zero. A NUL inside value ends the string early on the native side.
    ''' </summary>
    Public Shared Function CreateUTF8String(value As String) As IntPtr
        If value Is Nothing Then Return IntPtr.Zero
        Dim a = System.Text.Encoding.UTF8.GetBytes(value)
        Dim c = Marshal.AllocHGlobal(a.Length + 1)
        For i As Integer = 0 To a.Length - 1
            Marshal.WriteByte(c, i, a(i))
        Next
        Marshal.WriteByte(c, a.Length, 0)
        Return c
    End Function

    ''' <summary>
    ''' Accepts IntPtr.Zero so callers can free the result of CreateUTF8String(Nothing) without a
    ''' check.
    ''' </summary>
    Public Shared Sub FreeUTF8String(p As IntPtr)
        If p <> IntPtr.Zero Then
            Marshal.FreeHGlobal(p)
        End If
    End Sub
#End Region

#Region "Structures"
    ''' <summary>
    ''' Field order and types must match the native structures exactly. With sequential layout and
    ''' default packing, padding is inserted before the 8-byte Long fields, as in C on the same
    ''' platform. IntPtr fields make the sizes differ between 32-bit and 64-bit processes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_audio_frame_v2_t
        Public sample_rate As UInteger                  '!< The sample-rate of this buffer.
        Public no_channels As UInteger                  '!< The number of audio channels.
        Public no_samples As UInteger                   '!< The number of audio samples per channel.
        Public timecode As Long                         '!< The timecode of this frame in 100-nanosecond intervals.
        Public p_data As IntPtr                         '!< The audio data.
        Public channel_stride_in_bytes As UInteger      '!< The number of bytes to the next channel in p_data.
        Public p_metadata As IntPtr                     '!< Per frame metadata.
        Public timestamp As Long                        '!< This is only valid when receiving a frame and is
        '!< specified in 100ns intervals since the Unix Epoch.
    End Structure


    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_source_t
        Public p_ndi_name As IntPtr     '!< The name of the source. This is a NULL terminated UTF8 string.
        Public p_ip_address As IntPtr   '!< A null terminated UTF8 string of the IP address and port number for this source. May be NULL or empty.
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_find_create_t
        ''' <summary>
        ''' Marked U1 so the field takes one byte like a C++ bool. Without it the field would take
        ''' four bytes and shift every later field.
        ''' </summary>
        <MarshalAs(UnmanagedType.U1)>
        Public show_local_sources As Boolean    ' Specifies whether or not we would like this find instance to show local sources on this machine.
        Public p_groups As IntPtr '*< Specifies a pointer to an NULL terminated UTF8 string that contains the groups that this find instance will use.
        Public p_extra_ips As IntPtr '*< Specifies a pointer to an NULL terminated UTF8 string that contains a comma separated list of extra IP addresses.
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_send_create_t
        Public p_ndi_name As IntPtr '*< The source name. This must be non-NULL and be a NULL terminated UTF-8 string.
        Public p_groups As IntPtr '*< The list of groups that this send should be part of. This can be NULL if there are no groups specified.
        <MarshalAs(UnmanagedType.U1)>
        Public clock_video As Boolean '*< Whether or not we should be "clocking" the outputs and make the output frame-rate explicit.
        <MarshalAs(UnmanagedType.U1)>
        Public clock_audio As Boolean
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_recv_create_t
        ''' <summary>
        ''' The nested source struct is laid out inline, not as a pointer.
        ''' </summary>
        Public source_to_connect_to As NDIlib_source_t
        Public color_format As NDIlib_recv_color_format
        Public bandwidth As NDIlib_recv_bandwidth_e
        <MarshalAs(UnmanagedType.U1)>
        Public allow_video_fields As Boolean
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_recv_create_v3_t
        Public source_to_connect_to As NDIlib_source_t
        Public color_format As NDIlib_recv_color_format
        Public bandwidth As NDIlib_recv_bandwidth_e
        <MarshalAs(UnmanagedType.U1)>
        Public allow_video_fields As Boolean
        ''' <summary>
        ''' The only addition over NDIlib_recv_create_t. Left as IntPtr.Zero unless set.
        ''' </summary>
        Public p_ndi_name As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_tally_t
        <MarshalAs(UnmanagedType.U1)>
        Public on_program As Boolean
        <MarshalAs(UnmanagedType.U1)>
        Public on_preview As Boolean
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_video_frame_v2_t
        Public xres As UInteger
        Public yres As UInteger
        Public FourCC As UInteger
        ''' <summary>
        ''' The frame rate is the fraction frame_rate_N / frame_rate_D. For example, 30000 / 1001 ≈
        ''' 29.97 frames per second.
        ''' </summary>
        Public frame_rate_N As UInteger
        Public frame_rate_D As UInteger
        Public picture_aspect_ratio As Single
        Public frame_format_type As NDIlib_frame_format_type_e
        Public timecode As Long
        Public p_data As IntPtr   'This will be NULL if reading "video_data" on the receive side
        ''' <summary>
        ''' Bytes from one row to the next. For example, 1920 pixels at 4 bytes each (BGRA) is 7680,
        ''' and at 2 bytes each (UYVY) is 3840.
        ''' </summary>
        Public line_stride_in_bytes As UInteger
        Public p_metadata As IntPtr ' *< Per frame metadata for this frame. This is a NULL terminated UTF8 string.
        Public timestamp As Long    '!< This is only valid when receiving a frame and is specified in 100ns intervals since the Unix Epoch.
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_metadata_frame_t
        ''' <summary>
        ''' Byte count of p_data. The senders in this code include the terminating zero, so
        ''' "&lt;a/&gt;" gives 5.
        ''' </summary>
        Public length As UInteger
        Public timecode As Long
        Public p_data As IntPtr
    End Structure

    Public Enum NDIlib_recv_color_format
        NDIlib_recv_color_format_BGRX_BGRA = 0
        NDIlib_recv_color_format_UYVY_BGRA = 1
        NDIlib_recv_color_format_RGBX_RGBA = 2
        NDIlib_recv_color_format_UYVY_RGBA = 3
        ''' <summary>
        ''' Lets the library pick whichever format it delivers at least cost.
        ''' </summary>
        NDIlib_recv_color_format_fastest = 100
    End Enum

    Public Enum NDIlib_recv_bandwidth_e
        ''' <summary>
        ''' These are the native values and they are not ordered by bandwidth, so never compare them
        ''' numerically.
        ''' </summary>
        NDIlib_recv_bandwidth_metadata_only = -10
        NDIlib_recv_bandwidth_audio_only = 10
        NDIlib_recv_bandwidth_lowest = 0
        NDIlib_recv_bandwidth_highest = 100
    End Enum

    Public Enum NDIlib_frame_format_type_e
        NDIlib_frame_format_type_progressive = 1
        NDIlib_frame_format_type_interleaved = 0
        NDIlib_frame_format_type_field_0 = 2
        NDIlib_frame_format_type_field_1 = 3
    End Enum

    Public Enum NDIlib_FourCC_type_e As UInteger
        NDIlib_FourCC_type_UYVY = &H59565955UI
        NDIlib_FourCC_type_BGRA = &H41524742UI
    End Enum

    Public Enum NDIlib_frame_type_e
        NDIlib_frame_type_none = 0
        NDIlib_frame_type_video = 1
        NDIlib_frame_type_audio = 2
        NDIlib_frame_type_metadata = 3
        NDIlib_frame_type_error = 4
        NDIlib_frame_type_status_change = 100
    End Enum
#End Region

End Class
