' Holds a managed description of one NDI video, audio or metadata frame and converts it to and
' from the native v2 structures. Fields are shared across kinds: xres_samplerate is width or
' sample rate, yres_channels is height or channel count, fourcc_no_samples is FourCC or sample
' count, and stride is line or channel stride. Only the data and metadata pointers are copied,
' never the memory behind them, so a frame is usable only while that native memory is. SetFrameXML
' allocates a 4096-byte unmanaged buffer that ToVideoStruct hands on and FreeFrameXML releases.
Imports System.Text

Public Class NDIFrame
    Public type As NDIFrameType
    Public timecode As Long
    Public xres_samplerate As UInteger
    Public yres_channels As UInteger
    Public fourcc_no_samples As UInteger
    Public frame_rate_N, frame_rate_D As UInteger
    Public aspect_ratio As Single
    Public progressive As Boolean
    Public data As IntPtr
    Public stride, length As UInteger
    Public metadata As IntPtr

    ''' <summary>
    ''' Caps both the allocation in SetFrameXML and how far GetFrameXML scans for a terminator.
    ''' </summary>
    Public Const MAX_METADATA_LENGTH As Integer = 4096

    ''' <summary>
    ''' Marker frame in which only type is set; every other field keeps its default.
    ''' </summary>
    Friend Shared Function ConfigurationChange() As NDIFrame
        Dim f As New NDIFrame()
        f.type = NDIFrameType.ConfigurationChange
        Return f
    End Function

    Friend Shared Function FromStruct(ByVal v As NDIUnmanaged.NDIlib_video_frame_v2_t) As NDIFrame
        Dim f As New NDIFrame()
        f.type = NDIFrameType.Video
        f.timecode = v.timecode
        f.xres_samplerate = v.xres
        f.yres_channels = v.yres
        f.fourcc_no_samples = v.FourCC
        f.frame_rate_N = v.frame_rate_N
        f.frame_rate_D = v.frame_rate_D
        f.aspect_ratio = v.picture_aspect_ratio

        ' Only the progressive format gives True, so interleaved and both field formats all become
        ' False.
        If v.frame_format_type = NDIUnmanaged.NDIlib_frame_format_type_e.NDIlib_frame_format_type_progressive Then
            f.progressive = True
        Else
            f.progressive = False
        End If

        f.data = v.p_data
        f.stride = v.line_stride_in_bytes

        ' For video, length stays 0 and any per-frame XML is reached through the metadata pointer
        ' instead.
        f.metadata = v.p_metadata

        Return f
    End Function

    Friend Shared Function FromStruct(ByVal v As NDIUnmanaged.NDIlib_audio_frame_v2_t) As NDIFrame
        Dim f As New NDIFrame()
        f.type = NDIFrameType.Audio
        f.timecode = v.timecode
        f.xres_samplerate = v.sample_rate
        f.yres_channels = v.no_channels
        f.fourcc_no_samples = v.no_samples
        f.data = v.p_data
        ' For audio, stride carries the per-channel stride in bytes.
        f.stride = v.channel_stride_in_bytes

        Return f
    End Function

    Friend Shared Function FromStruct(ByVal m As NDIUnmanaged.NDIlib_metadata_frame_t) As NDIFrame
        Dim f As New NDIFrame()
        f.type = NDIFrameType.Metadata
        f.timecode = m.timecode
        f.data = m.p_data
        f.length = m.length
        Return f
    End Function

    Friend Function ToVideoStruct() As NDIUnmanaged.NDIlib_video_frame_v2_t
        Dim v As New NDIUnmanaged.NDIlib_video_frame_v2_t()
        v.timecode = Me.timecode
        v.xres = Me.xres_samplerate
        v.yres = Me.yres_channels
        v.FourCC = Me.fourcc_no_samples

        v.frame_rate_D = Me.frame_rate_D
        v.frame_rate_N = Me.frame_rate_N
        v.picture_aspect_ratio = Me.aspect_ratio

        ' False always maps back to interleaved, so a source frame that used a field format does
        ' not round-trip.
        If Me.progressive = True Then
            v.frame_format_type = NDIUnmanaged.NDIlib_frame_format_type_e.NDIlib_frame_format_type_progressive
        Else
            v.frame_format_type = NDIUnmanaged.NDIlib_frame_format_type_e.NDIlib_frame_format_type_interleaved
        End If

        v.p_data = Me.data
        v.p_metadata = Me.metadata

        v.line_stride_in_bytes = Me.stride
        Return v
    End Function

    Friend Function ToAudioStruct() As NDIUnmanaged.NDIlib_audio_frame_v2_t
        Dim v As New NDIUnmanaged.NDIlib_audio_frame_v2_t()
        v.timecode = Me.timecode
        v.sample_rate = Me.xres_samplerate
        v.no_channels = Me.yres_channels
        v.no_samples = Me.fourcc_no_samples
        v.p_data = Me.data
        v.channel_stride_in_bytes = Me.stride
        Return v
    End Function

    Friend Function ToMetadataStruct() As NDIUnmanaged.NDIlib_metadata_frame_t
        Dim m As New NDIUnmanaged.NDIlib_metadata_frame_t()
        m.timecode = Me.timecode
        m.length = Me.length
        m.p_data = Me.data
        Return m
    End Function

    Public Property FrameRate() As Single
        Get
            ' Rounds N/D to two places: 30000/1001 gives 29.97. A frame with both values zero,
            ' such as audio, gives NaN.
            Return Math.Round(CDbl(frame_rate_N) / CDbl(frame_rate_D), 2)
        End Get
        Set(ByVal value As Single)
            ' The three NTSC rates map to their exact /1001 fractions. Any other value is rounded
            ' to a whole number over 1, so 25 becomes 25/1 and 47.95 becomes 48/1.
            Select Case (Math.Round(value, 2))
                Case 29.97
                    frame_rate_N = 30000
                    frame_rate_D = 1001
                Case 59.94
                    frame_rate_N = 60000
                    frame_rate_D = 1001
                Case 23.98
                    frame_rate_N = 24000
                    frame_rate_D = 1001
                Case Else
                    frame_rate_N = Math.Round(value)
                    frame_rate_D = 1
            End Select
        End Set
    End Property

    Public Function GetXML() As String
        ' Treats length as including one trailing terminator byte and copies length − 1 bytes. For
        ' example, length 11 decodes 10 bytes. A length of 0 or 1 gives Nothing.
        If (type = NDIFrameType.Metadata AndAlso length > 1) Then
            Dim bytes As Byte() = New Byte(length - 2) {}
            Runtime.InteropServices.Marshal.Copy(data, bytes, 0, bytes.Length)
            Return System.Text.Encoding.UTF8.GetString(bytes)
        End If

        Return Nothing
    End Function

    Public Function GetFrameXML() As String
        If (type = NDIFrameType.Video AndAlso metadata <> IntPtr.Zero) Then
            ' Scans for the first zero byte, reading at most 4096 bytes. If no zero is found, all
            ' 4096 bytes are decoded.
            Dim bytes As Byte() = New Byte(MAX_METADATA_LENGTH - 1) {}
            Dim count As Integer = MAX_METADATA_LENGTH
            For i As Integer = 0 To MAX_METADATA_LENGTH - 1
                bytes(i) = Runtime.InteropServices.Marshal.ReadByte(metadata, i)
                If (bytes(i) = 0) Then
                    count = i
                    Exit For
                End If
            Next

            Return System.Text.Encoding.UTF8.GetString(bytes, 0, count)
        End If

        Return Nothing
    End Function

    Public Sub SetFrameXML(ByVal xml As String)
        ' XML is written only when no buffer is held yet. To replace it, FreeFrameXML must be
        ' called first.
        If (metadata = IntPtr.Zero) Then
            metadata = System.Runtime.InteropServices.Marshal.AllocHGlobal(MAX_METADATA_LENGTH)
            ' Zeroing the whole block means the byte after the copied text is already the
            ' terminator.
            Kernel32.ZeroMemory(metadata, MAX_METADATA_LENGTH)

            Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(xml)
            ' The check is >= rather than >, so at least one zero byte stays at the end. A
            ' 4095-byte encoding fits, while 4096 bytes throws.
            If (bytes.Length >= MAX_METADATA_LENGTH) Then
                Throw New System.Exception("Frame XML is too large")
            End If

            System.Runtime.InteropServices.Marshal.Copy(bytes, 0, metadata, bytes.Length)
        End If
    End Sub

    Public Sub FreeFrameXML()
        If (metadata <> IntPtr.Zero) Then
            System.Runtime.InteropServices.Marshal.FreeHGlobal(metadata)
            ' Resetting the pointer makes a repeat call do nothing and lets SetFrameXML allocate
            ' again.
            metadata = IntPtr.Zero
        End If
    End Sub

    Public Shared Function FormatMatch(ByVal a As NDIFrame, ByVal b As NDIFrame) As Boolean
        ' If either frame is Nothing, the result is False.
        If a Is Nothing Or b Is Nothing Then Return False
        If a.xres_samplerate <> b.xres_samplerate Then Return False
        If a.yres_channels <> b.yres_channels Then Return False
        ' For non-video frames only the first two fields are compared, which for audio means
        ' sample rate and channel count.
        If a.type = NDIFrameType.Video Then
            If a.frame_rate_D <> b.frame_rate_D Then Return False
            If (a.frame_rate_N <> b.frame_rate_N) Then Return False
            If (a.stride <> b.stride) Then Return False
            If (a.progressive <> b.progressive) Then Return False
            If (a.fourcc_no_samples <> b.fourcc_no_samples) Then Return False
        End If
        Return True
    End Function

    Public Overrides Function ToString() As String
        If type = NDIFrameType.Video Then
            ' Produces text such as "1920x1080 29.97p UYVY". Other FourCC values get no suffix,
            ' and metadata or configuration-change frames give "None".
            Dim s As String = xres_samplerate & "x" & yres_channels & " " & FrameRate
            If progressive Then
                s = s & "p"
            Else
                s = s & "i"
            End If
            Select Case fourcc_no_samples
                Case NDIUnmanaged.NDIlib_FourCC_type_e.NDIlib_FourCC_type_BGRA ' 8-bit BGRA pixels
                    s = s & " BGRA"
                Case NDIUnmanaged.NDIlib_FourCC_type_e.NDIlib_FourCC_type_UYVY ' UYVY format
                    s = s & " UYVY"
            End Select
            Return s
        ElseIf type = NDIFrameType.Audio Then
            Return xres_samplerate & " hz " & yres_channels & " channels"
        End If
        Return "None"
    End Function
End Class
