Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO

Namespace NDI
''' <summary>
''' P/Invoke declarations for the NDI runtime. Structures are passed to native code by reference, so
''' field order and types must match the C layout exactly. Reordering or retyping a field shifts
''' every field after it. Booleans carry MarshalAs U1 because the C++ bool is one byte; an unmarked
''' Boolean field marshals as four bytes.
''' </summary>
Public Class NDIUnmanaged

#Region "Export"
    ''' <summary>
    ''' This is only a file name, so Windows finds the library through the normal DLL search path.
    ''' The library loads on the first call through any of these imports. If it is missing, that
    ''' call throws DllNotFoundException.
    ''' </summary>
    Public Const DLL_PATH As String = "Processing.NDI.Lib.dll"

    ' This describes the source that we wish to connect to
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_find_create_t
        ' Should we include the sources on the local machine
        <MarshalAs(UnmanagedType.U1)>
        Public show_local_sources As Boolean

        ' Which groups do we want to search in order to find senders. Comma separated list with a NULL at the
        ' end. NULL list is "public". Sources will always be founding sending in the "public" group, even if
        ' that was not selected.
        Public p_groups As IntPtr

        ' Which extra IP addresses should we use to control discovery. Comma separated list with a NULL at
        ' the end. This is unlikely to be set for most use cases, but having an explicit list of extra IP
        ' addresses allows an application to control where discovery takes place (override inadequate broadcast
        ' domains, etc...).
        Public p_extra_ips As IntPtr

    End Structure

    ' Create a finder instance
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_find_create_v2(ByRef p_create_settings As NDIlib_find_create_t) As IntPtr

    End Function

    ' Destroy and existing finder instance
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_find_destroy(pinstance As IntPtr)
    End Sub

    ' Query the current set of sources that exist on the network. Returns a pointer to an array of sources.
    ' This should be called in a loop until NULL is returned
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_find_get_current_sources(pinstance As IntPtr, ByRef p_no_sources As Integer) _
        As IntPtr
    End Function

#End Region

#Region "Export"
    ''' <summary>
    ''' The two clock flags follow two pointers and are one byte each, so the structure ends in two
    ''' bytes plus padding.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_send_create_t
        ' The name of the NDI source to create. This is a NULL terminated UTF8 string
        Public p_ndi_name As IntPtr

        ' What groups should this source be part of, NULL means default
        Public p_groups As IntPtr

        ' Do not allow more than a single frame to be queued at any time
        <MarshalAs(UnmanagedType.U1)>
        Public clock_video As Boolean
        <MarshalAs(UnmanagedType.U1)>
        Public clock_audio As Boolean
    End Structure

    ' Create a new sender instance. This will return NULL if it fails
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_send_create(ByRef p_create_settings As NDIlib_send_create_t) As IntPtr

    End Function

    ' This will destroy an existing sender instance
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_destroy(p_instance As IntPtr)
    End Sub
    ' Send a video frame. This call will return once the entire buffer has been queued for actual send
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_send_video_v2(p_instance As IntPtr, ByRef p_video_data As NDIlib_video_frame_v2_t)
    End Sub
    ' Send a per frame metadata
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_send_metadata(p_instance As IntPtr, ByRef p_meta_data As NDIlib_metadata_frame_t)
    End Sub

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_send_audio_v2(p_instance As IntPtr, ByRef p_audio_data As NDIlib_audio_frame_v2_t)
    End Sub

    ' This allowes us to add connection metadata
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_clear_connection_metadata(p_instance As IntPtr)
    End Sub
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_send_add_connection_metadata(p_instance As IntPtr,
                                                          ByRef p_meta_data As NDIlib_metadata_frame_t)
    End Sub
    ' This will allow you to receive frames from this sender
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_send_capture(p_instance As IntPtr,
                                               ByRef p_meta_data As NDIlib_metadata_frame_t,
                                               timeout_in_ms As UInteger) As NDIFrameType

    End Function

    ''' <summary>
    ''' The timeout here is unsigned, while NDIlib_recv_capture_v2 takes a signed Integer.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_send_get_no_connections(p_instance As IntPtr, timeout_in_ms As UInteger) As UInteger
    End Function
    ' Tally parameters to/from the send site
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_send_get_tally(p_instance As IntPtr,
                                                 ByRef p_tally As NDIlib_tally_t,
                                                 timeout_in_ms As UInteger) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

#End Region

#Region "Export"
    ' This describes the source that we wish to connect to
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_recv_create_t
        ' The description of the NDI source that we want to connect to
        Public source_to_connect_to As NDIlib_source_t

        ' What color format do we want to receive the video in. This allows for video color conversion
        ' on the GPU. If this is not known at format, then use NDIlib_recv_color_format_fastest as the
        ' send and convert on the GPU to save CPU time and bandwidth.
        Public color_format As NDIlib_recv_color_format

        ' The NDI receiver bandwidth that you expect to receive at. If this means something different
        ' on a per NDI source basis then these will be expanded in the future.
        Public bandwidth As NDIlib_recv_bandwidth_e

        ' Should video fields be allowedd, or should they be combined into interleaved frames
        <MarshalAs(UnmanagedType.U1)>
        Public allow_video_fields As Boolean
    End Structure

    ''' <summary>
    ''' This matches NDIlib_recv_create_t with p_ndi_name added at the end, so the older structure
    ''' cannot be passed to NDIlib_recv_create_v3. NDIReceive leaves p_ndi_name at zero, which asks
    ''' for the default receiver name.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_recv_create_v3_t
        ' The description of the NDI source that we want to connect to
        Public source_to_connect_to As NDIlib_source_t

        ' What color format do we want to receive the video in. This allows for video color conversion
        ' on the GPU. If this is not known at format, then use NDIlib_recv_color_format_fastest as the
        ' send and convert on the GPU to save CPU time and bandwidth.
        Public color_format As NDIlib_recv_color_format

        ' The NDI receiver bandwidth that you expect to receive at. If this means something different
        ' on a per NDI source basis then these will be expanded in the future.
        Public bandwidth As NDIlib_recv_bandwidth_e

        ' Should video fields be allowed, or should they be combined into interleaved frames
        <MarshalAs(UnmanagedType.U1)>
        Public allow_video_fields As Boolean

        ' The name of the receiver, set to NULL if you wish the default name. This is a NULL terminated 
        ' UTF8 string
        Public p_ndi_name As IntPtr
    End Structure

    ' Extended receive function, this returns multiple video formats at the same time
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_create_v2(
        ByRef p_create_settings As NDIlib_recv_create_t) As IntPtr
    End Function

    ''' <summary>
    ''' Returns IntPtr.Zero when no receiver could be created; NDIReceive turns that into an
    ''' NDIException.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_create_v3(
        ByRef p_create_settings As NDIlib_recv_create_v3_t) As IntPtr
    End Function

    ' Destroy a receiver
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_recv_destroy(p_instance As IntPtr)
    End Sub
    ' This will allow you to receive frames from this source
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_capture_v2(
        p_instance As IntPtr,
        ByRef p_video_data As NDIlib_video_frame_v2_t,
        ByRef p_audio_dat As NDIlib_audio_frame_v2_t,
        ByRef p_meta_data As NDIlib_metadata_frame_t,
        timeout_in_ms As Integer) _
        As NDIlib_frame_type_e
    End Function

    ' Free the buffers returned by capture for video
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_recv_free_video_v2(
        p_instance As IntPtr, ByRef p_video_data As NDIlib_video_frame_v2_t)
    End Sub

    ' Free the buffers returned by capture for audio
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_recv_free_audio_v2(
        p_instance As IntPtr, ByRef p_audio_data As NDIlib_audio_frame_v2_t)
    End Sub
    ' Free the buffers returned by capture for metadata
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_recv_free_metadata(
        p_instance As IntPtr, ByRef p_meta_data As NDIlib_metadata_frame_t)
    End Sub
    ' This will allow you to send metadata to this source
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_send_metadata(
        p_instance As IntPtr, ByRef p_meta_data As NDIlib_metadata_frame_t) _
        As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    ' Set tally parameters on the receive site
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_set_tally(p_instance As IntPtr,
                                                 ByRef p_tally As NDIlib_tally_t) _
                                                 As <MarshalAs(UnmanagedType.U1)> Boolean

    End Function
#End Region

#Region "Export"

    ''' <summary>
    ''' Returns a pointer to a NUL-terminated UTF8 string; GetVersion reads it and does not free it.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_version() As IntPtr

    End Function

    Public Shared Function GetVersion() As String
        Dim utf8 As IntPtr = NDIlib_version()
        Return GetUTF8String(utf8)
    End Function

    ''' <summary>
    ''' Copies a NUL-terminated UTF8 string into a managed one. A zero pointer gives Nothing, not an
    ''' empty string. At most 4096 bytes are read, so a longer string is cut there, possibly inside
    ''' a multi-byte character, which the decoder turns into a replacement character.
    ''' </summary>
    Public Shared Function GetUTF8String(p As IntPtr) As String
        If p = IntPtr.Zero Then Return Nothing
        Using stream As New MemoryStream()
            ' read bytes
            Const UNICODE_LIMIT As Integer = 4096
            For offset As Integer = 0 To UNICODE_LIMIT - 1
                Dim value As Byte = Marshal.ReadByte(p, offset)
                ' The terminating zero is not part of the result.
                If value = 0 Then Exit For
                stream.WriteByte(value)
            Next
            ' return value
            Return Encoding.UTF8.GetString(stream.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Allocates with AllocHGlobal, so every non-zero result must be released with FreeUTF8String.
    ''' Nothing gives IntPtr.Zero, which leaves an optional name field unset.
    ''' </summary>
    Public Shared Function CreateUTF8String(value As String) As IntPtr
        If value Is Nothing Then Return IntPtr.Zero
        Dim utf8 As Byte() = Encoding.UTF8.GetBytes(value)
        ' One extra byte holds the terminator: "Cam" takes 4 bytes, and "" takes 1.
        Dim p As IntPtr = Marshal.AllocHGlobal(utf8.Length + 1)
        For i As Integer = 0 To utf8.Length - 1
            Marshal.WriteByte(p, i, utf8(i))
        Next
        Marshal.WriteByte(p, utf8.Length, 0)
        Return p
    End Function

    ''' <summary>
    ''' Use only for pointers from CreateUTF8String, since this calls FreeHGlobal. A zero pointer is
    ''' ignored, which pairs with CreateUTF8String(Nothing).
    ''' </summary>
    Public Shared Sub FreeUTF8String(p As IntPtr)
        If p = IntPtr.Zero Then Return
        Marshal.FreeHGlobal(p)
    End Sub

#End Region

#Region "Export"

    ' http://stackoverflow.com/questions/16538744/how-is-winapi-bool-best-expressed-as-blittable-if-at-all
    '
    ' A 1 byte value that will match the underlying bool in C++

    ' Received audio data
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_audio_frame_v2_t
        ''' <summary>
        ''' Same field order as the C audio frame. timecode follows three UInteger fields, so
        ''' Sequential layout pads it to an 8-byte boundary at offset 16, as the C compiler does.
        ''' </summary>
        Public sample_rate As UInteger
        Public no_channels As UInteger
        Public no_samples As UInteger
        Public timecode As Long
        Public p_data As IntPtr
        ' The inter channel stride in bytes, in bytes
        Public channel_stride_in_bytes As UInteger
        Public p_metadata As IntPtr
        Public timestamp As Long
    End Structure
    ' The different frame types from the SDK
    Public Enum NDIlib_frame_type_e
        ''' <summary>
        ''' NDIReceive.Receive maps none, error and any value not listed here to Nothing.
        ''' </summary>
        NDIlib_frame_type_none = 0
        ' A video buffer
        NDIlib_frame_type_video = 1
        ' An audio buffer
        NDIlib_frame_type_audio = 2
        ' More data (i.e. metadata) is availiable on calling capture again
        NDIlib_frame_type_metadata = 3
        ' There is an error in the connection and it is not likely to recover, or recommended to reconnect. 
        ' NOTE : These are normally associated with a Status Change for this source in my application.
        NDIlib_frame_type_error = 4
        ' This indicates a change in the status for the source. It does no signify any change 
        ' in connection status, only in characteristic of the source.  In this example AUDIO_ONLY
        ' mode.
        NDIlib_frame_type_status_change = 100
    End Enum

    ' How the video frame is laid out (progressive, interleaved or fields)
    Public Enum NDIlib_frame_format_type_e
        ' Progressive video
        NDIlib_frame_format_type_progressive = 1
        ' Interleaved video.
        NDIlib_frame_format_type_interleaved = 0
        ' Individual fields
        NDIlib_frame_format_type_field_0 = 2
        ''' <summary>
        ''' NDIFrame treats every value except progressive as non-progressive and writes such frames
        ''' back as interleaved.
        ''' </summary>
        NDIlib_frame_format_type_field_1 = 3
    End Enum

    ' Specify the bandwidth of the video
    Public Enum NDIlib_recv_bandwidth_e
        ' Receive metadata only
        NDIlib_recv_bandwidth_metadata_only = -10
        ' Receive metadata, audio only
        NDIlib_recv_bandwidth_audio_only = 10
        ' Receive metadata, audio, lowest bandwidth video
        NDIlib_recv_bandwidth_lowest = 0
        ' Receive metadata, audio, highest bandwidth video
        NDIlib_recv_bandwidth_highest = 100
    End Enum

    ' What color format do we want to receive the video in.
    Public Enum NDIlib_recv_color_format
        ''' <summary>
        ''' These values go to the SDK as plain integers, so they must keep their numbers.
        ''' NDIReceive chooses only between BGRX_BGRA and UYVY_BGRA.
        ''' </summary>
        NDIlib_recv_color_format_BGRX_BGRA = 0
        NDIlib_recv_color_format_UYVY_BGRA = 1
        NDIlib_recv_color_format_RGBX_RGBA = 2
        NDIlib_recv_color_format_UYVY_RGBA = 3
        NDIlib_recv_color_format_fastest = 100
    End Enum

    ''' <summary>
    ''' length counts the terminating zero; NDIFrame.GetXML relies on that and drops one byte. With
    ''' 64-bit pointers, length sits at offset 0, padding follows, timecode sits at 8 and p_data at
    ''' 16, for 24 bytes in total.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_metadata_frame_t
        ' The length of the string in UTF8 characters. This includes the NULL terminating character. If this
        ' is 0, then the length is assume to be the length of a NULL terminated string.
        Public length As UInteger
        ' The timecode of this frame in 100ns intervals
        Public timecode As Long
        ' The metadata as a UTF8 XML string. This is a NULL terminated string
        Public p_data As IntPtr
    End Structure

    ' Specify the source from which we want to receive video
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_source_t
        ' The name of the source to connect to. This is a UTF8 string that was retrieved from NDIlib_find. This
        ' can be NULL if the p_ip_address is valid. If both are set, then the p_ip_address is ignored
        Public p_ndi_name As IntPtr

        ' The URL address of the source to connect to. This is a UTF8 string that was retrieved from a 
        ' NDIlib_find instance. This can be NULL if the p_ndi_name is valid.
        Public p_ip_address As IntPtr

    End Structure


    ''' <summary>
    ''' Two one-byte fields make this structure 2 bytes. Without U1 each Boolean would marshal as 4
    ''' bytes, and the SDK would read on_preview from the wrong place.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_tally_t
        ' Is this currently on program output
        <MarshalAs(UnmanagedType.U1)>
        Public on_program As Boolean
        ' Is this currently on preview output
        <MarshalAs(UnmanagedType.U1)>
        Public on_preview As Boolean
    End Structure

    ' This describes a video frame

    ' Received video data
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_video_frame_v2_t
        ' The resolution of this frame. We will implement a resolution that is negotiated between the
        ' receiver and the sender rather than dictated.
        Public xres As UInteger

        Public yres As UInteger

        ' What FourCC this is with. This can be two values
        Public FourCC As UInteger

        ' What is the frame rate of this video in frame per second
        Public frame_rate_N As UInteger

        ''' <summary>
        ''' The frame rate is frame_rate_N / frame_rate_D: 30000/1001 is 29.97 fps, and 25/1 is 25
        ''' fps.
        ''' </summary>
        Public frame_rate_D As UInteger

        ' What is the picture aspect ratio of this frame
        Public picture_aspect_ratio As Single

        ' How is the interleaving of this data
        Public frame_format_type As NDIlib_frame_format_type_e

        ' What is the timecode of this frame in 100ns intervals
        Public timecode As Long

        ' The video data itself
        Public p_data As IntPtr

        ' The inter line stride of the video data, in bytes.
        Public line_stride_in_bytes As UInteger

        ' Some formats may have associated meta-data. This is a pointer to a UTF8 string that 
        ' specifies the meta-data that should be associated with this frame. This is a NULL terminated
        ' UTF8 string in an XML format. The meta-data may either be entirely self contained in this 
        ' string, or it may reference a remote file that is globally unique.
        Public p_metadata As IntPtr

        ' When was this frame received by the NDI (using a monotonic clock) in 100ns intervals
        Public timestamp As Long
    End Structure

#End Region
End Class
End Namespace
