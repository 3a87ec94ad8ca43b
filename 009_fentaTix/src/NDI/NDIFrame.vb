' Holds one NDI frame (video, audio or metadata) in a single managed shape. Paired fields change
' meaning with type: width or sample rate, height or channels, FourCC or sample count, line or
' channel stride. The FromStruct overloads and the To...Struct methods convert field by field
' between this shape and the native structs. Only the data pointer is kept, never the bytes, so
' data stays valid only as long as the buffer it came from.
Imports System.Runtime.InteropServices

Namespace NDI
Public Class NDIFrame
    Public type As NDIFrameType
    Public timecode As Long

    Public xres_samplerate As UInteger
    Public yres_channels As UInteger
    Public fourcc_no_samples As UInteger
    Public frame_rate_N As UInteger
    Public frame_rate_D As UInteger
    Public aspect_ratio As Single
    Public progressive As Boolean

    Public data As IntPtr
    Public stride As UInteger
    Public length As UInteger

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only type is set. All sizes, rates and pointers stay zero, so FrameRate on this frame
    ''' divides zero by zero.
    ''' </summary>
    Friend Shared Function ConfigurationChange() As NDIFrame
        Return New NDIFrame With {.type = NDIFrameType.ConfigurationChange}
    End Function

    Friend Shared Function FromStruct(v As NDIUnmanaged.NDIlib_video_frame_v2_t) As NDIFrame
        Dim r As New NDIFrame()
        r.type = NDIFrameType.Video
        r.timecode = v.timecode
        r.xres_samplerate = v.xres
        r.yres_channels = v.yres
        r.fourcc_no_samples = v.FourCC
        r.frame_rate_N = v.frame_rate_N
        r.frame_rate_D = v.frame_rate_D
        r.aspect_ratio = v.picture_aspect_ratio
        ' Both field formats (field_0 and field_1) also count as not progressive. ToVideoStruct
        ' later writes them back as interleaved.
        If v.frame_format_type = NDIUnmanaged.NDIlib_frame_format_type_e.NDIlib_frame_format_type_progressive Then
            r.progressive = True
        Else
            r.progressive = False
        End If
        r.data = v.p_data
        r.stride = v.line_stride_in_bytes
        Return r
    End Function

    ''' <summary>
    ''' Frame rate, aspect ratio and progressive stay at their defaults for audio.
    ''' </summary>
    Friend Shared Function FromStruct(v As NDIUnmanaged.NDIlib_audio_frame_v2_t) As NDIFrame
        Dim r As New NDIFrame()
        r.type = NDIFrameType.Audio
        r.timecode = v.timecode
        r.xres_samplerate = v.sample_rate
        r.yres_channels = v.no_channels
        r.fourcc_no_samples = v.no_samples
        r.data = v.p_data
        r.stride = v.channel_stride_in_bytes
        Return r
    End Function

    Friend Shared Function FromStruct(m As NDIUnmanaged.NDIlib_metadata_frame_t) As NDIFrame
        Dim r As New NDIFrame()
        r.type = NDIFrameType.Metadata
        r.timecode = m.timecode
        r.data = m.p_data
        r.length = m.length
        Return r
    End Function

    Friend Function ToVideoStruct() As NDIUnmanaged.NDIlib_video_frame_v2_t
        Dim r As New NDIUnmanaged.NDIlib_video_frame_v2_t()
        r.timecode = timecode
        r.xres = xres_samplerate
        r.yres = yres_channels
        r.FourCC = fourcc_no_samples
        r.frame_rate_D = frame_rate_D
        r.frame_rate_N = frame_rate_N
        r.picture_aspect_ratio = aspect_ratio
        If progressive Then
            r.frame_format_type = NDIUnmanaged.NDIlib_frame_format_type_e.NDIlib_frame_format_type_progressive
        Else
            r.frame_format_type = NDIUnmanaged.NDIlib_frame_format_type_e.NDIlib_frame_format_type_interleaved
        End If
        r.p_data = data
        r.line_stride_in_bytes = stride
        Return r
    End Function

    Friend Function ToAudioStruct() As NDIUnmanaged.NDIlib_audio_frame_v2_t
        Dim r As New NDIUnmanaged.NDIlib_audio_frame_v2_t With {
            .timecode = timecode,
            .sample_rate = xres_samplerate,
            .no_channels = yres_channels,
            .no_samples = fourcc_no_samples,
            .p_data = data,
            .channel_stride_in_bytes = stride
        }
        Return r
    End Function

    Friend Function ToMetadataStruct() As NDIUnmanaged.NDIlib_metadata_frame_t
        Dim r As New NDIUnmanaged.NDIlib_metadata_frame_t With {
            .timecode = timecode,
            .length = length,
            .p_data = data
        }
        Return r
    End Function

    Public Property FrameRate As Single
        Get
            ' Example: 30000/1001 gives 29.97002997, which rounds to 29.97. Because the division
            ' is done in Double, a zero denominator gives Infinity or NaN instead of throwing.
            Return CSng(Math.Round(CDbl(frame_rate_N) / CDbl(frame_rate_D), 2))
        End Get
        Set(value As Single)
            ' Rounding first lets a Single such as 29.97 still match. That value widens to about
            ' 29.9699993, and rounding brings it back to 29.97.
            Dim tweaked As Double = Math.Round(CDbl(value), 2)
            If tweaked = 29.97 Then
                frame_rate_N = 30000
                frame_rate_D = 1001
            ElseIf tweaked = 59.94 Then
                frame_rate_N = 60000
                frame_rate_D = 1001
            ElseIf tweaked = 23.98 Then
                frame_rate_N = 24000
                frame_rate_D = 1001
            Else
                ' Any other rate becomes a whole number over 1. For example, 25 becomes 25/1, and
                ' 24.5 becomes 24/1 because Math.Round rounds halves to even. A negative value
                ' makes CUInt throw.
                frame_rate_N = CUInt(Math.Round(CDbl(value)))
                frame_rate_D = 1
            End If
        End Set
    End Property

    Public Function GetXML() As String
        ' length includes the terminating zero, so a length of 6 copies 5 bytes. A length of 0 or
        ' 1, or a frame that is not metadata, returns Nothing.
        If type = NDIFrameType.Metadata AndAlso length > 1 Then
            ' length includes terminating zero
            Dim utf8 As Byte() = New Byte(length - 2) {}
            Marshal.Copy(data, utf8, 0, utf8.Length)
            Return System.Text.Encoding.UTF8.GetString(utf8)
        End If
        Return Nothing
    End Function

    Public Shared Function FormatMatch(a As NDIFrame, b As NDIFrame) As Boolean
        ' Only a's type decides which fields are compared. Audio frames match on sample rate and
        ' channel count alone, so differing sample counts still match.
        If a Is Nothing Or b Is Nothing Then Return False
        If a.xres_samplerate <> b.xres_samplerate Then Return False
        If a.yres_channels <> b.yres_channels Then Return False
        If a.type = NDIFrameType.Video Then
            If a.frame_rate_D <> b.frame_rate_D Then Return False
            If a.frame_rate_N <> b.frame_rate_N Then Return False
            If a.stride <> b.stride Then Return False
            If a.progressive <> b.progressive Then Return False
            If a.fourcc_no_samples <> b.fourcc_no_samples Then Return False
        End If
        Return True
    End Function

    Public Overrides Function ToString() As String
        If type = NDIFrameType.Video Then
            ' The result looks like "1920x1080 25p". A format name is appended only for the two
            ' FourCC values listed below.
            Dim r As String = xres_samplerate & "x" & yres_channels & " " & FrameRate
            If progressive Then r &= "p" Else r &= "i"
            Select Case fourcc_no_samples
                Case &H59565955UI
                    r &= " UYVY"
                Case &H41524742UI
                    r &= " BGRA"
            End Select
            Return r
        ElseIf type = NDIFrameType.Audio Then
            Return xres_samplerate & " hz " & yres_channels & " channels"
        Else
            ' Metadata and configuration-change frames print "None".
            Return "None"
        End If
    End Function
End Class
End Namespace
