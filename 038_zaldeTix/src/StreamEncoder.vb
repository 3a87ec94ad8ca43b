''' <summary>
''' Encodes video frames and audio samples and multiplexes them through a native muxer into MPEG-TS,
''' or into fragmented MP4 when the PacketInput flag is set, raising PacketEncoded for each chunk of
''' muxed output. Initialize validates the format, builds the video encoder and one TSAudioStream
''' per audio track, and creates the muxer; for MP4 the muxer is created later, once the first video
''' frame supplies codec extradata. Initialize then starts a thread running MuxProc. Callers push
''' data with WriteFrame and WriteSamples, and MuxProc pulls encoded output back out and hands it to
''' WriteFrameInternal and WriteSampleInternal, which move timestamps to a 90 kHz clock and call the
''' muxer. The muxer's write_packet callback raises the event. With OutputSRT set, a mux rate is
''' fixed, and a forward timestamp jump of half a second or more rebuilds the TS muxer with
''' timestamps restarting at zero.
''' </summary>
Public Class StreamEncoder
    Inherits VCBase

    Public Event PacketEncoded(ByVal sender As Object, ByVal e As TSPacketEventArgs)

    ''' <summary>
    ''' Kept in a field so the delegate stays reachable for as long as the native muxer holds the
    ''' function pointer made from it.
    ''' </summary>
    Private m_WriteFunc As calneRelCodecLibrary.write_packet
    Private m_pWriteFunc As IntPtr
    Private m_VideoIndex As Integer
    Private m_Format As TSFormat
    Private m_VideoEncoder As VCVideoEncoderBase
    ''' <summary>
    ''' Starts empty rather than Nothing; Initialize resizes it to one entry per audio track, and a
    ''' stream's position in it is also its muxer stream index.
    ''' </summary>
    Private m_AudioStreams As TSAudioStream() = New TSAudioStream() {}
    WithEvents m_Thread As VCThread

    Private m_Instance As IntPtr
    Private m_ATracks As Integer = 1
    Private m_Sync As VCLock = New VCLock
    Private m_MuxRate As Integer = 0

    ''' <summary>
    ''' -1 means no timestamp has been seen yet; _CheckDiscontinuity then takes the first timestamp
    ''' as both last value and offset.
    ''' </summary>
    Private m_LastTimestamp As Long = -1
    Private m_Offset As Long = 0
    ''' <summary>
    ''' In 100 ns units 5,000,000 is half a second: a forward jump at least this large between
    ''' consecutive timestamps counts as a discontinuity.
    ''' </summary>
    Private Const DISCONTINUITY As Long = 5000000

    ''' <summary>
    ''' 90 kHz clock used for every timestamp handed to the muxer.
    ''' </summary>
    Private m_Timebase As VCRational = New VCRational(1, 90000)
    Private m_PacketState As TSPacketState = TSPacketState.None
    ''' <summary>
    ''' False only from an Initialize with PacketInput until the first video frame, and MuxProc
    ''' holds back audio during that time.
    ''' </summary>
    Private m_MuxInitialized As Boolean = True

    Protected Sub OnPacketEncoded(ByVal buf As Byte(), ByVal len As Integer)
        Dim e As New TSPacketEventArgs(buf, len)
        RaiseEvent PacketEncoded(Me, e)
    End Sub

    ''' <summary>
    ''' Runs on m_Thread. Each pass reads at most one encoded frame, plus one encoded sample per
    ''' audio track, and writes them to the muxer; the frame is released even if writing throws.
    ''' When neither source yields data it sleeps 4 ms and leaves the loop.
    ''' </summary>
    Private Sub MuxProc()
        Dim frame As VCFrame = Nothing
        Dim sample As VCData = Nothing

        While Not m_Thread.IsThreadExited
            Dim found As Boolean = False

            If m_VideoEncoder.ReadFrame(frame) Then
                found = True

                Try
                    WriteFrameInternal(frame)
                Finally
                    frame.Release()
                End Try
            End If

            ' Audio waits for the MP4 muxer because that muxer is created only from the first
            ' video frame.
            If Not m_AudioStreams Is Nothing AndAlso m_MuxInitialized Then
                For Each ta As TSAudioStream In m_AudioStreams
                    sample = ta.AudioEncoder.ReadSamples()
                    If Not sample Is Nothing Then
                        found = True
                        WriteSampleInternal(ta.Index, sample)
                    End If
                Next
            End If

            If found = False Then
                Threading.Thread.Sleep(4)
                Exit While
            End If
        End While
    End Sub

    Public Sub Initialize(ByVal fmt As TSFormat, ByVal dev As VCDevice)
        ' All checks run before any native object or delegate is created. With AudioSeparateTracks
        ' set, the 8-channel cap is not applied here.
        If fmt.Channels > 8 And fmt.AudioSeparateTracks = False Then Throw New VCException("This encoder supports a maximum of 8 channels of audio.")
        If fmt.AudioCodec <> TSCodec.AAC And fmt.AudioCodec <> TSCodec.None Then Throw New VCException("Audio codec not supported.")
        If fmt.VideoCodec <> TSCodec.H264 And fmt.VideoCodec <> TSCodec.HEVC And fmt.VideoCodec <> TSCodec.AV1 Then Throw New VCException("Video codec not supported.")
        If Not fmt.SampleRate = 44100 And Not fmt.SampleRate = 48000 Then Throw New VCException("Sample rate not supported.")
        ' Both dimensions must be multiples of 4: 1920x1080 passes, while 1366x768 is rejected
        ' because 1366 mod 4 is 2.
        If fmt.Size.Width Mod 4 <> 0 Or fmt.Size.Height Mod 4 <> 0 Then Throw New VCException("Resolution not supported: " & fmt.Size.ToString)

        ' TSFormat is a class, so raising the floors here also changes the caller's object.
        If fmt.AudioBandwidth < 64000 Then
            fmt.AudioBandwidth = 64000
        End If
        If fmt.VideoBandwidth < 100000 Then
            fmt.VideoBandwidth = 100000
        End If
        m_WriteFunc = New calneRelCodecLibrary.write_packet(AddressOf Me.write_packet)
        ' This pointer is the write callback given to the native muxer in CreateMux and
        ' CreateMP4Mux.
        m_pWriteFunc = Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(m_WriteFunc)

        If (fmt.AudioCodec = TSCodec.None) Then
            m_ATracks = 0
        Else
            m_ATracks = 1
            If fmt.AudioSeparateTracks Then
                ' Each separate track carries one channel pair, so 6 channels give 3 tracks.
                m_ATracks = fmt.Channels / 2
                VCLogging.WriteInfo("TS.Encoder.SeparateAudioTracks: " & m_ATracks)
            End If
        End If

        m_MuxRate = 0
        ' Flags = (Flags Or X) is true only when flag X is already set.
        If fmt.Flags = (fmt.Flags Or TSFormatFlags.OutputSRT) Then
            Dim mr As Integer = fmt.VideoBandwidth
            mr += (fmt.AudioBandwidth * m_ATracks)
            ' Total bitrate plus 10%: 4,000,000 video and two 128,000 audio tracks give 4,256,000
            ' × 1.1 = 4,681,600. Without OutputSRT this stays 0, which also turns off the offset
            ' and discontinuity handling in the write methods.
            m_MuxRate = CInt(mr * 1.1F)

            VCLogging.WriteInfo("TS.Encoder.MuxRate: " & m_MuxRate)
        End If

        ' Stored before CreateMux because CreateMux reads m_Format.
        m_Format = fmt
        ' Without PacketInput the MPEG-TS muxer is created now. With it, creation waits until
        ' WriteFrameInternal has the first frame's codec headers for the MP4 muxer.
        If fmt.Flags <> (fmt.Flags Or TSFormatFlags.PacketInput) Then
            CreateMux()
        End If

        If fmt.VideoCodec = TSCodec.HEVC Then
            m_VideoEncoder = New VCHEVCEncoder(dev)
        ElseIf fmt.VideoCodec = TSCodec.AV1 Then
            m_VideoEncoder = New VCAV1Encoder(dev)
        ElseIf fmt.VideoCodec = TSCodec.H264 Then
            m_VideoEncoder = New VC264Encoder(dev)
        End If

        m_VideoEncoder.Initialize(New VCVideoProfile("Custom", fmt.Size, fmt.FrameRate, fmt.VideoBandwidth, fmt.KeyFrameInterval, fmt.VideoProfile))

        If fmt.Flags = (fmt.Flags Or TSFormatFlags.PacketInput) Then
            m_MuxInitialized = False
        End If

        'Audio streams are guaranteed to start from index 0
        ReDim m_AudioStreams(m_ATracks - 1)

        ' Separate tracks are stereo each; otherwise one track carries all channels. With no audio
        ' codec the loop does not run and the array stays empty.
        For i As Integer = 0 To m_ATracks - 1
            Dim ch As Integer = fmt.Channels
            If fmt.AudioSeparateTracks Then
                ch = 2
            End If
            Dim au As New TSAudioStream(i, fmt.SampleRate, ch, fmt.AudioBandwidth)
            m_AudioStreams(i) = au
            VCLogging.WriteInfo("TS.Encoder.NewAudioTrack: " & i & "," & fmt.SampleRate & "," & ch & "," & fmt.AudioBandwidth)
        Next

        ' Video takes the stream index after the audio tracks, so 2 audio tracks put video at
        ' index 2.
        m_VideoIndex = m_AudioStreams.Length

        m_Thread = New VCThread
        ' The thread starts last, once the encoder, the audio streams and, for TS, the muxer
        ' exist.
        m_Thread.StartThread(AddressOf MuxProc, Nothing)

        VCLogging.WriteInfo("TS.NewEncoder: " & fmt.Size.ToString & "," & fmt.FrameRate & "," & fmt.VideoBandwidth & "," & fmt.KeyFrameInterval & "," & fmt.AudioBandwidth & "," & fmt.SampleRate & "," & fmt.Channels & "," & fmt.AudioSeparateTracks)
    End Sub

    Private Sub CreateMux()
        m_Instance = calneRelCodecLibrary.FF_CreateInstance()
        If m_Instance = IntPtr.Zero Then
            Throw New VCException("Could not create TS Muxer.")
        End If

        Dim fmt As TSFormat = m_Format
        Dim audiofmt As String = Nothing
        If (fmt.AudioCodec = TSCodec.AAC) Then
            audiofmt = GetCodecName(fmt.AudioCodec)
        End If

        ' 1316 bytes is seven 188-byte TS packets per output chunk.
        Dim hr As Integer = calneRelCodecLibrary.FF_SetOutputFormat2(m_Instance, "mpegts", GetCodecName(fmt.VideoCodec), audiofmt, m_ATracks, fmt.SampleRate, IntPtr.Zero, m_MuxRate, 1316, m_pWriteFunc)
        If hr <> 0 Then
            Throw New VCException("Could not initialize TS Muxer: " & hr)
        End If
        VCLogging.WriteInfo("TS.NewMuxer")
    End Sub

    Private Sub CreateMP4Mux(ByVal blob As Byte())
        m_Instance = calneRelCodecLibrary.FF_CreateInstance()
        If m_Instance = IntPtr.Zero Then
            Throw New VCException("Could not create MP4 Muxer.")
        End If

        Dim fmt As TSFormat = m_Format
        ' These ffmpeg movflags write an initial moov with no samples, then a fragment per frame,
        ' so output can be streamed as it is written.
        Dim outparams As String = "frag_every_frame+empty_moov+default_base_moof"
        Dim audiofmt As String = Nothing
        If (fmt.AudioCodec = TSCodec.AAC) Then
            audiofmt = GetCodecName(fmt.AudioCodec)
        End If
        Dim videofmt As String = GetCodecName(fmt.VideoCodec)

        m_Timebase = New VCRational(1, 90000)

        Dim extrabytes As Integer = 0

        ' The video stream is declared with the same 90 kHz timebase that ConvertTimestampFromNS
        ' targets.
        Dim hr As Integer = calneRelCodecLibrary.FF_SetVideoCodec(m_Instance, videofmt, calneRelCodecLibrary.GetFFPixelFormat(VCVideoFormat.NV12), m_Format.Size.Width, m_Format.Size.Height, m_Format.VideoBandwidth, extrabytes, m_Timebase.num, m_Timebase.den, 1)
        If hr <> 0 Then
            Throw New VCException("Could not initialize MP4 Muxer Codec: " & hr)
        End If

        ' Packets the muxer emits while writing the header are reported under Header;
        ' WriteFrameInternal changes the state before writing each frame.
        m_PacketState = TSPacketState.Header

        Dim outopt As Byte() = Nothing
        ' 10485760 bytes is 10 MiB.
        Dim avioContextBufferSize As Integer = 10485760

        ' blob, the parameter sets or sequence header taken from the first frame, is handed to the
        ' muxer as codec extradata.
        hr = calneRelCodecLibrary.FF_SetOutputFormat3(m_Instance, "mp4", videofmt, audiofmt, m_ATracks, fmt.SampleRate, IntPtr.Zero, outopt, 0, outparams, blob, blob.Length, avioContextBufferSize, m_pWriteFunc)
        If hr <> 0 Then
            Throw New VCException("Could not initialize MP4 Muxer: " & hr)
        End If
        VCLogging.WriteInfo("TS.NewMP4Muxer: " & blob.Length)
    End Sub

    Private Sub DestroyMux()
        ' The handle is zeroed after destroying it, so a second call does nothing;
        ' _CheckDiscontinuity and DisposeInternal both call this.
        If m_Instance <> IntPtr.Zero Then
            calneRelCodecLibrary.FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
        End If
    End Sub

    Protected Overrides Sub DisposeInternal()
        ' The mux thread is disposed before the encoders, audio streams and muxer that MuxProc
        ' uses.
        If Not m_Thread Is Nothing Then
            m_Thread.Dispose()
        End If
        If Not m_VideoEncoder Is Nothing Then
            m_VideoEncoder.Dispose()
            m_VideoEncoder = Nothing
        End If
        If Not m_AudioStreams Is Nothing Then
            For Each ta As TSAudioStream In m_AudioStreams
                ta.Dispose()
            Next
            m_AudioStreams = Nothing
        End If
        DestroyMux()
        MyBase.DisposeInternal()
    End Sub

    Private Function GetCodecName(ByVal c As TSCodec) As String
        Select Case c
            Case TSCodec.H264
                Return "h264"
            Case TSCodec.AV1
                ' AV1 maps to the libaom encoder name.
                Return "libaom-av1"
            Case TSCodec.AAC
                Return "aac"
            Case TSCodec.HEVC
                Return "hevc"
            Case Else
                Throw New VCException("Codec not supported")
        End Select
    End Function

    ''' <summary>
    ''' Native callback for muxed output: buf holds buflen valid bytes, which are passed on through
    ''' PacketEncoded, and 0 is returned to the native caller.
    ''' </summary>
    Private Function write_packet(ByVal opaque As IntPtr, ByVal buf As Byte(), ByVal buflen As Integer) As Integer
        OnPacketEncoded(buf, buflen)
        Return 0
    End Function

    ''' <summary>
    ''' Audio and video both call this, so both feed m_LastTimestamp. Timestamps before the offset
    ''' are ignored without changing state. Example: last 10,000,000, next 16,000,000 gives delta
    ''' 6,000,000 ≥ 5,000,000, so the TS muxer is rebuilt and the offset becomes 16,000,000, making
    ''' that packet's written timestamp 0. A backward jump gives a negative delta and does not
    ''' reset.
    ''' </summary>
    Private Sub _CheckDiscontinuity(ByVal tsns As Long)
        If m_LastTimestamp = -1 Then
            m_LastTimestamp = tsns
            m_Offset = tsns
            VCLogging.WriteInfo("TS.Offset: " & tsns)
        End If

        If tsns < m_Offset Then
            VCLogging.WriteInfo("TS.SkipDisc: " & tsns)
            Return
        End If

        Dim delta As Long = tsns - m_LastTimestamp
        If delta >= DISCONTINUITY Then
            VCLogging.WriteInfo("TS.Discontinuity: " & tsns & "," & delta & "," & m_Offset)
            DestroyMux()
            CreateMux()
            m_Offset = tsns
        End If

        m_LastTimestamp = tsns
    End Sub

    ''' <summary>
    ''' Example: 1 s = 10,000,000 gives 10,000,000 × 90000 / 1 / 10,000,000 = 90,000; a 333,333
    ''' duration gives 2999.997, which CLng rounds to 3000.
    ''' </summary>
    Private Function ConvertTimestampFromNS(ByVal ts As Long) As Long
        'Convert a generic uncompressed timestamp (100ns units) to the timebase used by the video encoder
        ts *= m_Timebase.den
        ts = CLng(ts / m_Timebase.num)
        ts = CLng(ts / 10000000)
        Return ts
    End Function

    Private Sub WriteFrameInternal(ByVal f As VCFrame)
        Dim ts As Long = f.Timestamp
        Dim dur As Long = f.Duration

        ' Offset and discontinuity handling runs only in SRT mode; frames stamped before the
        ' offset are dropped.
        If m_MuxRate > 0 Then
            _CheckDiscontinuity(ts)
            ts -= m_Offset
            If ts < 0 Then
                VCLogging.WriteInfo("TS.SkipVideo: " & ts)
                Return
            End If
        End If

        Dim buf As VCBuffer = f.GetBuffer(0)
        ' The buffer stays locked until the muxer has consumed p, and Finally unlocks it even if
        ' writing throws.
        Dim p As IntPtr = buf.LockBuffer()
        Try
            Dim len As Integer = buf.CurrentLength
            Dim hr As Integer
            Dim keyframe As Integer

            If Not m_MuxInitialized Then
                ' The first frame is copied to extract the parameter sets, or the AV1 sequence
                ' header, as MP4 extradata.
                Dim arr As Byte() = New Byte(len - 1) {}
                Runtime.InteropServices.Marshal.Copy(p, arr, 0, len)
                If m_Format.VideoCodec = TSCodec.AV1 Then
                    arr = AV1_ExtractExtraData(arr)
                Else
                    arr = H264_ExtractExtraData(arr)
                End If
                CreateMP4Mux(arr)
                m_MuxInitialized = True
            End If

            ts = ConvertTimestampFromNS(ts)
            dur = ConvertTimestampFromNS(dur)

            keyframe = 0

            ' The keyframe flag goes to the muxer, and PacketState reports the kind of frame being
            ' written.
            If f.KeyFrame Then
                keyframe = 1
                m_PacketState = TSPacketState.KeyFrame
            Else
                m_PacketState = TSPacketState.None
            End If

            ' ts is passed as both timestamp arguments; a negative result throws, which ends up in
            ' m_Thread_ThreadException.
            hr = calneRelCodecLibrary.FF_WriteFormat(m_Instance, m_VideoIndex, p, len, keyframe, ts, ts, dur)
            If hr < 0 Then Throw New VCException("SRT Write Video Error: " & hr)

        Finally
            buf.UnlockBuffer()
        End Try
    End Sub

    Private Function H264_ExtractExtraData(ByVal b As Byte()) As Byte()
        ' Concatenates the kept NAL units with their start codes, so SPS, PPS and an IDR slice
        ' yield SPS followed by PPS.
        Dim arrBuf As Byte()() = H264_ExtractNALs(b)

        Using ms As New IO.MemoryStream
            For Each arr As Byte() In arrBuf
                ' Byte 4 follows the 4-byte start code. Its low 5 bits are the NAL type: 7 is SPS
                ' and 8 is PPS. For HEVC bits 1-6 are the type: 32 VPS, 33 SPS and 34 PPS.
                Dim typ As Byte = arr(4) And &H1FS
                Dim keep As Boolean = typ = 7S Or typ = 8S
                If m_Format.VideoCodec = TSCodec.HEVC Then
                    typ = (arr(4) >> 1) And &H3FS
                    keep = typ >= 32S And typ <= 34S
                End If
                If keep Then
                    ms.Write(arr, 0, arr.Length)
                End If
            Next

            Return ms.ToArray
        End Using
    End Function

    ''' <summary>
    ''' AV1 output is a run of OBUs without start codes. A header byte holds the OBU type in bits
    ''' 3-6 (1 is the sequence header), an extension byte flag in bit 2 and a size flag in bit 1;
    ''' the size is LEB128. Only the sequence header OBU is kept.
    ''' </summary>
    Private Function AV1_ExtractExtraData(ByVal b As Byte()) As Byte()
        Dim i As Integer = 0
        While i < b.Length
            ' pos skips the header byte, plus the extension byte when bit 2 is set.
            Dim pos As Integer = i + 1
            If (b(i) And &H4) <> 0 Then pos += 1
            ' Without a size field the OBU runs to the end of the buffer.
            Dim size As Integer = b.Length - pos
            If (b(i) And &H2) <> 0 Then
                size = 0
                Dim shift As Integer = 0
                Do
                    ' LEB128 packs 7 bits per byte, low group first, and continues while bit 7 is
                    ' set: 0x8A 0x01 gives 10 + (1 << 7) = 138.
                    size = size Or ((b(pos) And &H7F) << shift)
                    shift += 7
                    pos += 1
                Loop While (b(pos - 1) And &H80) <> 0
            End If
            If ((b(i) >> 3) And &HF) = 1 Then
                ' The copy spans the header, extension and size bytes plus the payload.
                Dim arr As Byte() = New Byte(pos + size - i - 1) {}
                Array.Copy(b, i, arr, 0, arr.Length)
                Return arr
            End If
            i = pos + size
        End While

        ' An empty array means no sequence header OBU was found.
        Return New Byte() {}
    End Function

    ''' <summary>
    ''' Splits at each 00 00 00 01, so every piece after the first starts with its start code. Bytes
    ''' before the first start code form their own piece, and 3-byte start codes do not split.
    ''' Example: 00 00 00 01 67 … 00 00 00 01 68 … yields two pieces.
    ''' </summary>
    Private Function H264_ExtractNALs(ByVal b As Byte()) As Byte()()
        Dim l As New Generic.List(Of Byte())

        Dim i As Integer = 0
        Dim ms As New IO.MemoryStream

        While i < b.Length
            If (i + 3) < b.Length Then
                If b(i) = 0 And b(i + 1) = 0 And b(i + 2) = 0 And b(i + 3) = 1 Then
                    If ms.Length > 0 Then l.Add(ms.ToArray)
                    ms = New IO.MemoryStream
                End If
            End If
            ms.WriteByte(b(i))
            i += 1
        End While

        If ms.Length > 0 Then
            l.Add(ms.ToArray)
        End If

        Return l.ToArray
    End Function

    Private Sub WriteSampleInternal(ByVal idx As Integer, ByVal f As VCData)
        ' f.Timestamp counts samples at the format's sample rate.
        Dim ts As Long = f.Timestamp

        If m_MuxRate > 0 Then
            ' SRT mode goes samples → 100 ns → offset → 90 kHz: 48,000 at 48 kHz is 10,000,000,
            ' and with a zero offset becomes 90,000.
            ts = CLng((ts * 10000000) / m_Format.SampleRate)
            _CheckDiscontinuity(ts)
            ts -= m_Offset

            If ts < 0 Then
                VCLogging.WriteInfo("TS.SkipAudio: " & ts)
                Return
            End If

            ts = CLng((ts * 90000) / 10000000)
        Else
            ' Scaled straight to 90 kHz: 1024 samples at 48 kHz give 1920.
            ts = CLng((ts * 90000) / m_Format.SampleRate)
        End If

        Dim hr As Integer = calneRelCodecLibrary.FF_WriteFormat(m_Instance, idx, f.Data, f.DataLength, 0, ts, ts, 0)
        If hr < 0 Then Throw New System.Exception("SRT Write Audio Error: " & hr)
    End Sub

    Public Function GetFrame() As VCFrame
        Return m_VideoEncoder.GetFrame()
    End Function

    Public Function WriteFrame(ByVal f As VCFrame) As Boolean
        Return m_VideoEncoder.WriteFrame(f)
    End Function

    Public Function WriteSamples(ByVal s As VCSample) As Boolean
        ' Every track receives the same sample block with i * 2 as the second argument, matching
        ' the two channels per track set up in Initialize; the value returned is that of the last
        ' track.
        If m_AudioStreams.Length > 1 Then
            Dim ret As Boolean = False

            For i As Integer = 0 To m_AudioStreams.Length - 1
                ret = m_AudioStreams(i).Write(s, i * 2)
            Next

            Return ret
        Else
            ' A single track feeds its encoder directly.
            Return m_AudioStreams(0).AudioEncoder.WriteSamples(s)
        End If
    End Function

    ''' <summary>
    ''' Exceptions raised on the mux thread, such as muxer write errors, are passed to
    ''' OnThreadException under the name TSEncoder.Mux.
    ''' </summary>
    Private Sub m_Thread_ThreadException(ByVal sender As Object, ByVal e As VCExceptionEventArgs) Handles m_Thread.ThreadException
        OnThreadException(e.Exception, "TSEncoder.Mux")
    End Sub

    Public Sub ForceKeyFrame()
        m_VideoEncoder.ForceKeyFrame()
    End Sub

    ''' <summary>
    ''' Written by CreateMP4Mux and WriteFrameInternal on the mux thread: Header during MP4 setup,
    ''' then KeyFrame or None for the frame last written.
    ''' </summary>
    Public ReadOnly Property PacketState As TSPacketState
        Get
            Return m_PacketState
        End Get
    End Property
End Class
