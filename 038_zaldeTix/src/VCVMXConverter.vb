''' <summary>
''' Transcodes a media file into a MOV file with ProRes video in 10-bit 4:2:2 and PCM audio written
''' as-is, using two worker threads. The demux thread pulls frames from the source: it feeds video
''' into a decoder it creates on the first video frame and queues audio frames. The encode thread
''' takes decoded frames, converts UYVY into the preallocated planar frame, encodes it, and writes
''' each finished video packet after first writing all queued audio. m_InTransitVideo counts frames
''' accepted by the decoder but not yet encoded. Once the demux thread has exited and that count is
''' zero, a Nothing frame flushes the encoder, and the -300 status from packet reads ends the encode
''' thread. Each worker procedure does one step per call and returns, and an exception on either
''' thread is recorded and cancels both.
''' </summary>
Public Class VCVMXConverter
    Inherits VCBase
    Private m_SourceFilename As String
    Private m_DestFilename As String
    Private m_Source As VCSourceBase
    Private m_Decoder As VCVideoDecoderBase
    Private WithEvents m_DemuxThread As VCThread
    Private WithEvents m_EncodeThread As VCThread
    Private m_Encoder As IntPtr
    Private m_EncoderFrame As calneRelCodecLibrary.FFFrame
    Private m_EncoderFrameLength As Integer
    Private m_TimeBase As VCRational
    ''' <summary>
    ''' Incremented by the demux thread and decremented by the encode thread through Interlocked
    ''' only.
    ''' </summary>
    Private m_InTransitVideo As Integer = 0
    ''' <summary>
    ''' Set by the encode thread once the Nothing frame has been sent to flush the encoder.
    ''' </summary>
    Private m_FlushSent As Boolean = False
    Private m_AudioQueue As Queue(Of VCFrame)
    Private m_SampleRate As Integer = 0
    Private m_Channels As Integer = 0
    Private m_BlockAlign As Integer = 0
    Private m_AudioStreamIndex As Integer = 0
    Private m_Clock As Stopwatch
    ''' <summary>
    ''' Timestamp of the last encoded video frame, in the source's 10,000,000-per-second units, as
    ''' the PTS conversion divides by that figure. Both progress properties read it.
    ''' </summary>
    Private m_LastFrameTimestamp As Long = 0
    Private m_Duration As Long = 0
    Private m_LastException As VCExceptionEventArgs
    Private m_Profile As VCProResProfile
    Public Sub New(srcFilename As String, dstFilename As String, profile As VCProResProfile)
        m_SourceFilename = srcFilename
        m_DestFilename = dstFilename
        m_Profile = profile

        ' Both file checks run before anything is allocated, so failing them leaves nothing to
        ' dispose.
        If Not IO.File.Exists(m_SourceFilename) Then Throw New IO.FileNotFoundException("Source File Not Found", m_SourceFilename)
        If IO.File.Exists(m_DestFilename) Then Throw New VCException("Destination file already exists")
        m_AudioQueue = New Queue(Of VCFrame)
        m_Source = New MFFileSource(srcFilename)
        m_Duration = m_Source.GetDuration()
        ' SetupStreams needs m_Source and sets the encoder, time base and frame the threads use,
        ' so the threads start only after it. A failure frees the source and encoder instance.
        Try
            SetupStreams()
        Catch
            Dispose()
            Throw
        End Try
        ' The clock starts just before the threads, so TimeRemaining measures only conversion
        ' time.
        m_Clock = Stopwatch.StartNew
        m_DemuxThread = New VCThread
        m_DemuxThread.StartThread(AddressOf DemuxProc, Nothing)
        m_EncodeThread = New VCThread
        m_EncodeThread.StartThread(AddressOf EncodeProc, Nothing)

    End Sub
    ''' <summary>
    ''' Returns the first stream of the given type, or Nothing when the source has none.
    ''' </summary>
    Private Function GetStreamByType(t As VCFrameType) As VCInfo
        For Each vsrc In m_Source.GetStreams
            If vsrc.FrameType = t Then Return vsrc
        Next
        Return Nothing
    End Function
    Private Sub SetupStreams()
        Dim hr As Integer = 0
        ' The instance is created first so that DisposeInternal can destroy it if any later step
        ' throws.
        m_Encoder = calneRelCodecLibrary.FF_CreateInstance()
        Dim acodec As String = Nothing

        Dim asrc As VCAudioInfo = GetStreamByType(VCFrameType.Audio)
        ' Audio is optional. Without it acodec stays Nothing, which is passed to the output
        ' format, and the video stream index becomes 0.
        If Not asrc Is Nothing Then
            m_SampleRate = asrc.SampleRate
            m_Channels = asrc.Channels

            ' m_BlockAlign is the number of bytes per sample frame across all channels.
            ' WriteAllAudio later divides buffer lengths by it to get packet durations.
            If asrc.Format = VCAudioFormat.PCM16 Then
                m_BlockAlign = m_Channels * 2
                acodec = "pcm_s16le"
                hr = calneRelCodecLibrary.FF_SetAudioCodec(m_Encoder, acodec, 1, m_SampleRate, m_Channels, 0, 0, 0)
            ElseIf asrc.Format = VCAudioFormat.Float32 Then
                m_BlockAlign = m_Channels * 4
                acodec = "pcm_f32le"
                hr = calneRelCodecLibrary.FF_SetAudioCodec(m_Encoder, acodec, 3, m_SampleRate, m_Channels, 0, 0, 0)
            Else
                Throw New VCException("Audio Format Not Supported:  " & asrc.Format.ToString)
            End If

            If hr <> 0 Then Throw New VCException("Could not create audio encoder: " & hr)
        End If


        Dim vsrc As VCVideoInfo = GetStreamByType(VCFrameType.Video)
        ' Unlike audio, a missing video stream is fatal.
        If vsrc Is Nothing Then Throw New VCException("Could not find video stream.")
        ' The time base is seconds per frame, so the encoder's timestamps count frames. A 400000
        ' interval gives 1/25.
        m_TimeBase = VCRational.FromInterval(vsrc.Interval)
        Dim pixfmt As Integer = calneRelCodecLibrary.FF_GetPixelFormatByName("yuv422p10le")

        hr = calneRelCodecLibrary.FF_SetVideoCodec(m_Encoder, "prores", pixfmt, vsrc.Size.Width, vsrc.Size.Height, 0, m_Profile, m_TimeBase.num, m_TimeBase.den, 0)
        If hr <> 0 Then Throw New VCException("Could not create encoder: " & hr)
        hr = calneRelCodecLibrary.FF_SetOutputFormat(m_Encoder, "mov", "prores", acodec, m_SampleRate, Nothing, m_DestFilename)

        If hr <> 0 Then Throw New VCException("Could not create muxer: " & hr)

        ' One contiguous buffer holds all three planes: Y at 2 bytes per pixel, then U and V at
        ' half width and 2 bytes per sample, so each has a width-byte row. At 1920x1080 the planes
        ' are 4,147,200, 2,073,600 and 2,073,600 bytes, 8,294,400 in total.
        m_EncoderFrame = New calneRelCodecLibrary.FFFrame(8)
        With m_EncoderFrame
            .Format = pixfmt
            .Width = vsrc.Size.Width
            .Height = vsrc.Size.Height
            ' Video is stream 1 when there is audio, because m_AudioStreamIndex stays 0.
            .StreamIndex = 1
            If acodec Is Nothing Then .StreamIndex = 0
            .Stride(0) = .Width * 2
            .Stride(1) = .Width
            .Stride(2) = .Width
            ' A nonzero length also tells DisposeInternal that Data(0) was allocated.
            m_EncoderFrameLength = .Stride(0) * .Height + .Stride(1) * .Height + .Stride(2) * .Height
            .Data(0) = Runtime.InteropServices.Marshal.AllocHGlobal(m_EncoderFrameLength)
            .Data(1) = .Data(0).ToInt64 + (.Width * .Height * 2)
            .Data(2) = .Data(1).ToInt64 + (.Width * .Height)
            .DTS = Long.MinValue
        End With


    End Sub
    Public Function IsCompleted() As Boolean
        ' Completion follows the demux thread alone, through end of file or Cancel, not the encode
        ' thread.
        If m_DemuxThread.IsThreadExited Then Return True
        Return False

    End Function
    Public ReadOnly Property LastException As VCExceptionEventArgs
        Get
            Return m_LastException
        End Get
    End Property
    Public ReadOnly Property PercentComplete As Single
        Get
            If IsCompleted() Then
                Return 1
            ElseIf m_Duration > 0 Then
                ' Ratio of the last encoded timestamp to the source duration, clamped to 1.
                Dim x As Single = m_LastFrameTimestamp
                x = x / m_Duration
                If x > 1 Then x = 1
                Return x
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property TimeRemaining As TimeSpan
        Get
            If IsCompleted() Then Return TimeSpan.Zero
            ' Elapsed milliseconds per unit of media time, scaled by the media time left. For
            ' example, 10,000 ms spent reaching timestamp 50,000,000 of a 100,000,000 duration
            ' gives 0.0002 ms per unit and 10,000 ms remaining.
            If m_Clock.ElapsedMilliseconds > 0 And m_LastFrameTimestamp > 0 Then
                Dim msPerFrame As Double = m_Clock.ElapsedMilliseconds
                msPerFrame = msPerFrame / m_LastFrameTimestamp
                Dim durRemaining = m_Duration - m_LastFrameTimestamp
                Return TimeSpan.FromMilliseconds(durRemaining * msPerFrame)
            Else
                Return TimeSpan.Zero
            End If

        End Get
    End Property
    Protected Overrides Sub DisposeInternal()
        ' The threads are disposed before the source, decoder, encoder and frame buffer their
        ' procedures use are released.
        If Not m_DemuxThread Is Nothing Then m_DemuxThread.Dispose()
        If Not m_EncodeThread Is Nothing Then m_EncodeThread.Dispose()

        If Not m_Source Is Nothing Then
            m_Source.Dispose()
            m_Source = Nothing
        End If

        If Not m_Decoder Is Nothing Then
            m_Decoder.Dispose()
            m_Decoder = Nothing
        End If

        If m_Encoder <> Nothing Then
            calneRelCodecLibrary.FF_DestroyInstance(m_Encoder)
            m_Encoder = Nothing
        End If

        If m_EncoderFrameLength > 0 Then
            Runtime.InteropServices.Marshal.FreeHGlobal(m_EncoderFrame.Data(0))
            m_EncoderFrameLength = 0
        End If

        ' Any audio frames still queued hold a reference taken in DemuxProc, so each one is
        ' released here.
        If Not m_AudioQueue Is Nothing Then
            SyncLock m_AudioQueue
                While m_AudioQueue.Count > 0
                    m_AudioQueue.Dequeue().Release()
                End While
            End SyncLock
        End If
        MyBase.DisposeInternal()
    End Sub
    Private Sub EncodeProc()
        ' m_Decoder is set by the demux thread on the first video frame. Until then this call only
        ' sleeps and returns.
        Dim decoder = DirectCast(m_Decoder, VCVMXDecoder)
        If decoder Is Nothing Then
            Threading.Thread.Sleep(2)
            Return
        End If

        Dim frm As VCFrame = Nothing
        If Not decoder.ReadFrame(frm) Then
            ' Once the flush has been sent, the calls only drain packets until the -300 status
            ' makes ReadAllPackets begin the thread exit.
            If m_FlushSent Then
                ReadAllPackets()
            ElseIf m_DemuxThread.IsThreadExited AndAlso Threading.Interlocked.CompareExchange(m_InTransitVideo, 0, 0) = 0 Then
                calneRelCodecLibrary.FF_EncodeFrame(m_Encoder, 0, Nothing)
                m_FlushSent = True
                ReadAllPackets()
            End If
            Threading.Thread.Sleep(2)
            Return

        End If
        Try
            Dim vinfo As VCVideoInfo = frm.Info
            Dim buf As VCBuffer = frm.GetBuffer(0)
            Dim ptr As IntPtr = buf.LockBuffer()
            Try
                ' The decoded UYVY frame is repacked into the three planes allocated in
                ' SetupStreams, using the source row stride.
                calneRelCodecLibrary.UYVYToYUV422P10(ptr, vinfo.GetBufferStride(0), m_EncoderFrame.Data(0), m_EncoderFrame.Data(1), m_EncoderFrame.Data(2), m_EncoderFrame.Stride(0), m_EncoderFrame.Stride(1), vinfo.Size.Width, vinfo.Size.Height)
            Finally
                buf.UnlockBuffer()
            End Try
            ' Converts 10,000,000-per-second units into frames of the time base. With time base
            ' 1/25, timestamp 400000 becomes 400000*25/1/10,000,000 = 1. The duration is converted
            ' the same way.
            m_EncoderFrame.PTS = frm.Timestamp * m_TimeBase.den
            m_EncoderFrame.PTS = m_EncoderFrame.PTS / m_TimeBase.num
            m_EncoderFrame.PTS = m_EncoderFrame.PTS / 10000000
            m_EncoderFrame.DTS = m_EncoderFrame.PTS

            m_EncoderFrame.Duration = frm.Duration * m_TimeBase.den
            m_EncoderFrame.Duration = m_EncoderFrame.Duration / m_TimeBase.num
            m_EncoderFrame.Duration = m_EncoderFrame.Duration / 10000000

            Dim hr As Integer
            While Not m_EncodeThread.IsThreadExited

                ' Each attempt reuses the same frame buffer, so the loop must finish before the
                ' next decoded frame overwrites it.
                hr = calneRelCodecLibrary.FF_EncodeFrame(m_Encoder, calneRelCodecLibrary.FFStreamType.Video, m_EncoderFrame)
                If hr = 0 Then
                    m_LastFrameTimestamp = frm.Timestamp
                    ' And is used rather than AndAlso so that the decrement runs on every
                    ' successful encode. If the last frame is encoded after demuxing has ended,
                    ' the flush is sent here.
                    If Threading.Interlocked.Decrement(m_InTransitVideo) = 0 And m_DemuxThread.IsThreadExited Then
                        hr = calneRelCodecLibrary.FF_EncodeFrame(m_Encoder, 0, Nothing)
                        m_FlushSent = True
                    End If
                    ReadAllPackets()
                    Return
                ElseIf hr = -44 Then
                    ReadAllPackets()
                    Threading.Thread.Sleep(2)
                Else
                    Throw New VCException("Could not encode frame: " & hr)
                End If
            End While
        Finally
            ' The decoded frame is released whether encoding succeeded, was cancelled or threw.
            frm.Release()
        End Try
    End Sub
    Private Sub ReadAllPackets()

        Dim hr As Integer
        Dim pkt As calneRelCodecLibrary.FFPacket
        While Not m_EncodeThread.IsThreadExited

            ' -44 means no packet is ready yet. Any other status first writes all queued audio, so
            ' audio up to this point goes to the file before the video packet.
            hr = calneRelCodecLibrary.FF_ReadPacket(m_Encoder, calneRelCodecLibrary.FFStreamType.Video, pkt)
            If hr = -44 Then
                Return
            End If
            WriteAllAudio()
            ' -300 marks the end of the encoder output. It asks the encode thread to exit, which
            ' also ends this loop.
            If hr = -300 Then
                m_EncodeThread.BeginThreadExit()
            Else
                ' Every video packet is given a duration of 1, which is one frame in the 1/rate
                ' time base.
                pkt.Duration = 1
                If hr <> 0 Then Throw New VCException("Could not read packet: " & hr)
                hr = calneRelCodecLibrary.FF_WriteFormat(m_Encoder, m_EncoderFrame.StreamIndex, pkt.Buffer, pkt.Length, 1, pkt.PTS, pkt.DTS, pkt.Duration)
                If hr <> 0 Then Throw New VCException("Could not write packet: " & hr & "," & pkt.Length)
                ' The packet is handed back to the library only after a successful write, because
                ' either failure above throws first.
                calneRelCodecLibrary.FF_ReturnPacket(m_Encoder, pkt)

            End If

        End While
    End Sub
    ''' <summary>
    ''' Only requests an exit. IsCompleted turns true once the demux thread has exited.
    ''' </summary>
    Public Sub Cancel()
        m_EncodeThread.BeginThreadExit()
        m_DemuxThread.BeginThreadExit()
    End Sub

    Private Sub WriteAllAudio()
        ' The count is checked again inside the lock because only the dequeue is synchronised with
        ' DemuxProc's enqueue.
        While m_AudioQueue.Count > 0
            Dim frm As VCFrame = Nothing
            SyncLock m_AudioQueue
                If m_AudioQueue.Count > 0 Then frm = m_AudioQueue.Dequeue
            End SyncLock
            If Not frm Is Nothing Then
                Try
                    ' Converts the timestamp into sample units. 1 s (10,000,000) at 48000 Hz gives
                    ' 48000.
                    Dim ts = frm.Timestamp * m_SampleRate
                    ts = ts / 10000000.0
                    Dim buf As VCBuffer = frm.GetBuffer(0)
                    Dim ptr = buf.LockBuffer()
                    Try
                        ' The duration in sample frames. A 4096-byte buffer of stereo PCM16 with
                        ' block align 4 gives 1024.
                        Dim dura As Long = buf.CurrentLength / m_BlockAlign
                        Dim hr = calneRelCodecLibrary.FF_WriteFormat(m_Encoder, m_AudioStreamIndex, ptr, buf.CurrentLength, 1, ts, ts, dura)
                        If hr <> 0 Then Throw New VCException("Could not write audio packet: " & hr & "," & dura & "," & ts)
                    Finally
                        buf.UnlockBuffer()
                    End Try
                Finally
                    frm.Release()
                End Try
            End If

        End While

    End Sub
    ''' <summary>
    ''' Handles at most one source frame per call and, at end of file, asks its own thread to exit.
    ''' </summary>
    Private Sub DemuxProc()
        Dim frm As VCFrame = Nothing
        Dim sts = m_Source.GetNextFrame(frm)

        If Not frm Is Nothing Then
            Try
                If TypeOf frm.Info Is VCVideoInfo Then
                    Dim vinfo = DirectCast(frm.Info, VCVideoInfo)
                    If m_Decoder Is Nothing Then
                        ' The decoder is created from the first video frame's size and interval,
                        ' so later frames are assumed to share them.
                        m_Decoder = New VCVMXDecoder(vinfo.Size, vinfo.Interval, 5)

                    End If
                    ' Retries every 2 ms until the decoder accepts the frame. The counter rises
                    ' only on acceptance, so a cancelled frame is never counted.
                    While Not m_DemuxThread.IsThreadExited
                        If m_Decoder.WriteFrame(frm) Then
                            Threading.Interlocked.Increment(m_InTransitVideo)
                            Exit While
                        Else
                            Threading.Thread.Sleep(2)
                        End If
                    End While
                ElseIf TypeOf frm.Info Is VCAudioInfo Then
                    Dim ainfo = DirectCast(frm.Info, VCAudioInfo)
                    ' The extra reference keeps the frame alive in the queue after the Finally
                    ' below drops this procedure's own reference. WriteAllAudio or DisposeInternal
                    ' releases it later.
                    frm.AddRef()

                    SyncLock m_AudioQueue
                        m_AudioQueue.Enqueue(frm)
                    End SyncLock

                End If
            Finally
                frm.Release()
            End Try
        End If
        ' A frame that arrives with the EOF status is still handled above before the exit is
        ' requested.
        If sts = VCSourceStatus.EOF Then
            m_DemuxThread.BeginThreadExit()
            Return
        End If

    End Sub

    ''' <summary>
    ''' Handles failures from both threads: it reports the failure, keeps it for LastException and
    ''' cancels both threads, so IsCompleted becomes true.
    ''' </summary>
    Private Sub m_DemuxThread_ThreadException(sender As Object, e As VCExceptionEventArgs) Handles m_DemuxThread.ThreadException, m_EncodeThread.ThreadException
        OnThreadException(e.Exception, e.Source)
        m_LastException = e
        Cancel()
    End Sub
End Class
