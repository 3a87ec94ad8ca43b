' Declares P/Invoke entry points into the native NDI file recorder library, along with the enums
' and structures they exchange. The IntPtr returned by NDIlib_file_recorder_create is the instance
' handle that every other recorder entry point takes, until NDIlib_file_recorder_destroy releases
' it. Text crosses the boundary only as raw IntPtr values, so callers allocate the native strings
' they pass in and must convert any pointers they get back. Structures are passed ByRef and read
' or filled in place, so their field order and sizes must mirror the native layout.
Imports System.Runtime.InteropServices

Public Class NDIFileUnmanaged

    Public Const DLL_PATH As String = "Processing.NDI.Lib.File.x64.dll"

    <DllImport("Processing.NDI.Lib.File.x64.dll")> _
    Public Shared Function NDIlib_file_recorder_create(ByRef p_create_settings As NDIlib_file_recorder_create_t) As IntPtr
    End Function
    <DllImport("Processing.NDI.Lib.File.x64.dll")> _
    Public Shared Sub NDIlib_file_recorder_destroy(p_instance As IntPtr)
    End Sub
    ''' <summary>
    ''' Boolean results are marshalled as U1 so that one native byte is read. Without it the
    ''' marshaller assumes a four-byte Win32 BOOL.
    ''' </summary>
    <DllImport("Processing.NDI.Lib.File.x64.dll")> _
    Public Shared Function NDIlib_file_recorder_start(p_instance As IntPtr, p_output_prefix As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    ''' <summary>
    ''' Waits up to timeout_in_ms for a recorder event, fills p_out_event and also returns an event
    ''' type, so the caller can branch on the return value.
    ''' </summary>
    <DllImport("Processing.NDI.Lib.File.x64.dll")> _
    Public Shared Function NDIlib_file_recorder_capture_event(p_instance As IntPtr, ByRef p_out_event As NDIlib_file_recorder_event_t, timeout_in_ms As UInteger) As NDIlib_file_recorder_event_type_e
    End Function

    <DllImport("Processing.NDI.Lib.File.x64.dll")> _
    Public Shared Sub NDIlib_file_recorder_stop(p_instance As IntPtr)
    End Sub

    <DllImport("Processing.NDI.Lib.File.x64.dll")> _
    Public Shared Function NDIlib_file_recorder_rollover(p_instance As IntPtr, p_new_output_prefix As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("Processing.NDI.Lib.File.x64.dll")> _
    Public Shared Function NDIlib_file_recorder_is_recording(p_instance As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    ''' <summary>
    ''' p_out_path receives a pointer to native text, not a managed string, so it must be converted
    ''' before use.
    ''' </summary>
    <DllImport("Processing.NDI.Lib.File.x64.dll")> _
    Public Shared Function NDIlib_file_recorder_get_current_file(p_instance As IntPtr, ByRef p_out_path As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("Processing.NDI.Lib.File.x64.dll")> _
    Public Shared Function NDIlib_file_recorder_get_stats(p_instance As IntPtr, ByRef p_out_stats As NDIlib_file_recorder_stats_t) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    ''' <summary>
    ''' These sizes set the inline buffer lengths in NDIlib_file_recorder_event_t. Changing one
    ''' changes the size of that structure and the offset of every field after the buffer.
    ''' </summary>
    Public Const NDIlib_file_recorder_event_message_max_size As Integer = 1024
    Public Const NDIlib_file_recorder_event_source_format_max_size As Integer = 1024
    Public Const NDIlib_file_recorder_event_path_max_size As Integer = 4096

    Public Enum NDIlib_file_recorder_event_type_e
        None = 0
        Started = 1
        Rollover = 2
        OpenFailed = 3
        WriteFailed = 4
        [Error] = 5
        FormatChanged = 6
        FirstFrame = 7
        SourceLost = 8
        SourceConnected = 9
        FileClosed = 10
        ProxyMissing = 11
    End Enum

    ''' <summary>
    ''' Both names are raw pointers to native text that the caller supplies.
    ''' </summary>
    Public Structure NDIlib_file_recorder_source_t
        Public p_ndi_name As IntPtr
        Public p_url_address As IntPtr
    End Structure

    ''' <summary>
    ''' Values are single bits, so they combine with Or: Video Or Audio gives 3, and All gives 1 + 2
    ''' + 4 = 7.
    ''' </summary>
    <Flags>
    Public Enum NDIlib_file_recorder_track_flags_e
        None = 0 ' Track flags
        Video = (1 << 0)
        Audio = (1 << 1)
        Metadata = (1 << 2)
        All = (Video Or Audio Or Metadata) ' Convenience flags
    End Enum

    Public Enum NDIlib_file_video_frame_format_e
        Interleaved = 0
        Progressive = 1
        Field0 = 2
        Field1 = 3
    End Enum

    ''' <summary>
    ''' VB structures use sequential layout by default, so field order here is the native order. The
    ''' U1 attribute keeps the Boolean at one byte.
    ''' </summary>
    Public Structure NDIlib_file_video_track_format_t
        <MarshalAs(UnmanagedType.U1)> Dim is_high_quality As Boolean ' Is this a high quality (+alpha) or normal track
        Dim xres As Integer
        Dim yres As Integer
        Dim frame_rate_n As Integer
        Dim frame_rate_d As Integer
        Dim fourcc As UInteger
        Dim frame_format_type As NDIlib_file_video_frame_format_e
        Dim picture_aspect_ratio As Single
    End Structure

    Public Structure NDIlib_file_source_format_t
        Dim video_track_count As UInteger
        ''' <summary>
        ''' The two video track formats are separate inline fields rather than an array, which gives
        ''' the structure a fixed size.
        ''' </summary>
        Dim video_tracks_1 As NDIlib_file_video_track_format_t
        Dim video_tracks_2 As NDIlib_file_video_track_format_t

        ' Audio format (only single track supported currently)
        Dim audio_sample_rate As Integer
        Dim audio_no_channels As Integer
        Dim audio_bit_depth As UInteger

        Dim audio_fourcc As UInteger
    End Structure

    Public Structure NDIlib_file_recorder_stats_t
        Dim bytes_written As ULong

        Dim video_frames As ULong
        Dim audio_frames As ULong
        Dim metadata_frames As ULong

        Dim receiver_dropped_video_frames As ULong
        Dim receiver_dropped_audio_frames As ULong
        Dim receiver_dropped_metadata_frames As ULong

        Dim pipeline_dropped_video_frames As ULong
        Dim pipeline_dropped_audio_frames As ULong
        Dim pipeline_dropped_metadata_frames As ULong

        Dim write_dropped_frames As ULong

        Dim rollover_count As ULong
        Dim recording_time_100ns As ULong

        Dim last_video_pts_100ns As ULong
        Dim last_audio_pts_100ns As ULong
        Dim last_metadata_pts_100ns As ULong
    End Structure

    ''' <summary>
    ''' Marshalled by value, the three byte arrays sit inline at their SizeConst lengths (4096, 1024
    ''' and 1024 bytes), and every later field lies past them.
    ''' </summary>
    Public Structure NDIlib_file_recorder_event_t
        Dim type As NDIlib_file_recorder_event_type_e

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=NDIlib_file_recorder_event_path_max_size)>
        Public p_path() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=NDIlib_file_recorder_event_message_max_size)>
        Public p_message() As Byte
        Dim track_flags As NDIlib_file_recorder_track_flags_e
        Dim dropped_packet_count As ULong
        Dim first_pts_100ns As ULong

        Dim last_fps_100ns As ULong
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=NDIlib_file_recorder_event_source_format_max_size)>
        Public source_format() As Byte
        Dim source_format_payload As NDIlib_file_source_format_t
    End Structure

    ''' <summary>
    ''' Passed ByRef to NDIlib_file_recorder_create. The filename pattern is a raw pointer whose
    ''' native memory the caller allocates.
    ''' </summary>
    Public Structure NDIlib_file_recorder_create_t
        Dim source_to_connect_to As NDIlib_file_recorder_source_t
        Dim track_flags As NDIlib_file_recorder_track_flags_e
        <MarshalAs(UnmanagedType.U1)> Dim record_float_audio_planar_32f As Boolean
        <MarshalAs(UnmanagedType.U1)> Dim disable_auto_rollover_on_format_change As Boolean
        Dim p_output_filename_pattern As IntPtr
        <MarshalAs(UnmanagedType.U1)> Dim disable_proxy_track As Boolean
        Dim rollover_max_file_size_bytes As ULong
    End Structure
End Class
