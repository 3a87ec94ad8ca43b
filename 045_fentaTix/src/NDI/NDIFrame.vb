' Holds one NDI video, audio or metadata frame in a single managed shape and converts it to and
' from the native frame structs. The FromStruct overloads build a frame from what a receiver
' captured, and the To*Struct methods rebuild the native struct for sending. Several fields are
' shared between frame kinds, so their meaning depends on type. FrameRate converts decimal rates
' to numerator/denominator pairs, GetXML reads metadata text, and FormatMatch compares the formats
' of two frames.
Imports System.Runtime.InteropServices

Namespace NDI
Public Class NDIFrame
    ''NDIFrame contains enough information to be able to send and receive across a network
    Public type As NDIFrameType
    Public timecode As Long
    Public xres_samplerate As UInt32
    Public yres_channels As UInt32
    Public fourcc_no_samples As UInt32
    Public frame_rate_N As UInt32
    Public frame_rate_D As UInt32
    Public aspect_ratio As Single

    Public progressive As Boolean
    ''' <summary>
    ''' This is the native pointer copied from the struct, not a copy of the bytes, so it is only
    ''' usable while that native buffer is.
    ''' </summary>
    Public data As IntPtr
    Public stride As UInt32
    ''' <summary>
    ''' Only metadata frames use length, where it gives the byte count at data.
    ''' </summary>
    Public length As UInt32

    Friend Shared Function FromStruct(v As NDIUnmanaged.NDIlib_video_frame_t) As NDIFrame
        Dim s As New NDIFrame
        s.type = NDIFrameType.Video
        s.timecode = v.timecode
        s.xres_samplerate = v.xres
        s.yres_channels = v.yres
        s.fourcc_no_samples = v.FourCC
        s.frame_rate_N = v.frame_rate_N
        s.frame_rate_D = v.frame_rate_D
        s.aspect_ratio = v.picture_aspect_ratio
        ' Only the progressive format sets progressive to True, and ToVideoStruct turns False back
        ' into interleaved.
        If (v.frame_format_type = NDIUnmanaged.NDIlib_frame_format_type_e.NDIlib_frame_format_type_progressive) Then
            s.progressive = True
        Else
            s.progressive = False
        End If
        s.data = v.p_data
        s.stride = v.line_stride_in_bytes
        Return s
    End Function

    Friend Shared Function FromStruct(v As NDIUnmanaged.NDIlib_audio_frame_t) As NDIFrame
        Dim s As New NDIFrame
        s.type = NDIFrameType.Audio
        s.timecode = v.timecode
        s.xres_samplerate = v.sample_rate
        s.yres_channels = v.no_channels
        s.fourcc_no_samples = v.no_samples
        s.data = v.p_data
        ' For audio, stride holds the byte distance between channel planes rather than a line
        ' stride.
        s.stride = v.channel_stride_in_bytes
        Return s
    End Function

    Friend Shared Function FromStruct(m As NDIUnmanaged.NDIlib_metadata_frame_t) As NDIFrame
        Dim s As New NDIFrame
        s.type = NDIFrameType.Metadata
        s.timecode = m.timecode
        s.data = m.p_data
        s.length = m.length
        Return s
    End Function

    Friend Function ToVideoStruct() As NDIUnmanaged.NDIlib_video_frame_t
        Dim s As New NDIUnmanaged.NDIlib_video_frame_t
        s.timecode = Me.timecode
        s.xres = Me.xres_samplerate
        s.yres = Me.yres_channels
        s.FourCC = Me.fourcc_no_samples
        s.frame_rate_D = Me.frame_rate_D
        s.frame_rate_N = Me.frame_rate_N
        s.picture_aspect_ratio = Me.aspect_ratio
        If (Me.progressive) Then
            s.frame_format_type = NDIUnmanaged.NDIlib_frame_format_type_e.NDIlib_frame_format_type_progressive
        Else
            s.frame_format_type = NDIUnmanaged.NDIlib_frame_format_type_e.NDIlib_frame_format_type_interleaved
        End If

        s.p_data = data
        s.line_stride_in_bytes = stride
        Return s
    End Function

    Friend Function ToAudioStruct() As NDIUnmanaged.NDIlib_audio_frame_t
        Dim s As New NDIUnmanaged.NDIlib_audio_frame_t
        s.timecode = timecode
        s.sample_rate = xres_samplerate
        s.no_channels = yres_channels
        s.no_samples = fourcc_no_samples

        s.p_data = data
        s.channel_stride_in_bytes = stride
        Return s
    End Function

    Friend Function ToMetadataStruct() As NDIUnmanaged.NDIlib_metadata_frame_t
        Dim s As New NDIUnmanaged.NDIlib_metadata_frame_t
        s.timecode = Me.timecode
        s.length = Me.length
        s.p_data = Me.data
        Return s
    End Function

    Public Property FrameRate() As Single
        Get
            ' For example, 30000/1001 is 29.97002..., which is reported as 29.97.
            Dim fR As Double = frame_rate_N / frame_rate_D
            Return Math.Round(fR, 2)
        End Get
        Set(value As Single)
            Dim fR As Double = Math.Round(value, 2)

            ' Rounding to two places first lets a value such as 29.9700 match here. The three
            ' fractional rates get a denominator of 1001, so 59.94 becomes 60000/1001.
            If (fR = 29.97) Then
                frame_rate_N = 30000
                frame_rate_D = 1001
            ElseIf (fR = 59.94) Then
                frame_rate_N = 60000
                frame_rate_D = 1001
            ElseIf (fR = 23.98) Then
                frame_rate_N = 24000
                frame_rate_D = 1001
            Else
                ' Any other rate is stored as a whole number over 1, so 25 becomes 25/1; the
                ' conversion to UInt32 loses any fractional part.
                frame_rate_N = value
                frame_rate_D = 1
            End If

        End Set
    End Property

    Public Function GetXML() As String
        If (type = NDIFrameType.Metadata AndAlso length > 1) Then
            ' The last byte of the buffer is dropped, so a length of 6 copies 5 bytes. A length of
            ' 0 or 1, or a frame that is not metadata, returns Nothing.
            Dim trimmedBytes(CInt(length) - 2) As Byte
            Marshal.Copy(data, trimmedBytes, 0, trimmedBytes.Length)
            Dim xml As String = System.Text.Encoding.UTF8.GetString(trimmedBytes)
            Return xml
        Else
            Return Nothing
        End If
    End Function
    Public Shared Function FormatMatch(a As NDIFrame, b As NDIFrame) As Boolean

        If (a Is Nothing Or b Is Nothing) Then Return False

        ' Audio frames are compared only on sample rate and channel count. Video frames are also
        ' compared on rate, stride, scan type and FourCC, and the type of b is not checked.
        If (a.xres_samplerate <> b.xres_samplerate) Then Return False
        If (a.yres_channels <> b.yres_channels) Then Return False

        If (a.type = NDIFrameType.Video) Then
            If (a.frame_rate_D <> b.frame_rate_D) Then Return False
            If (a.frame_rate_N <> b.frame_rate_N) Then Return False
            If (a.stride <> b.stride) Then Return False
            If (a.progressive <> b.progressive) Then Return False
            If (a.fourcc_no_samples <> b.fourcc_no_samples) Then Return False
        End If

        Return True
    End Function
End Class
End Namespace
