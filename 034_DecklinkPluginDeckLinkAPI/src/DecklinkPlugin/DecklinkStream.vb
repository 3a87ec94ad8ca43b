' Connects one DeckLink device to the AVStream model as either a capture stream or a playout
' stream, chosen once in the constructor by the channel type. For capture, the driver thread calls
' VideoInputFrameArrived, which fills two locked queues and signals m_DataArrived, and Receive
' dequeues from those queues on the caller's thread. For playout, each SendBegin hands out a
' device frame and an audio buffer to fill, and the matching SendEnd shows them. SendEnd either
' shows them at once, paced by the hardware clock, or schedules them ahead on a timeline built
' from m_Duration and m_TimeScale. In scheduled playout, ScheduledFrameCompleted puts shown frames
' back into a fixed pool. StartStream, the SendBegin/SendEnd pairs or Receive, StopStream and
' DisposeInternal are expected in that order.
Imports DecklinkPlugin.DeckLinkAPI
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports AVSDK


Namespace Global.DecklinkPlugin
Partial Public Class DecklinkStream
    Inherits AVStream

    Implements IDeckLinkInputCallback
    Implements IDeckLinkVideoOutputCallback
    Implements IDeckLinkAudioOutputCallback
    Dim m_Decklink As IDeckLink
    Dim m_Output As IDeckLinkOutput
    ''' <summary>
    ''' The same device object is held as an input or an output interface depending on the channel
    ''' type, and only one of m_Input and m_Output is set.
    ''' </summary>
    Dim m_Input As IDeckLinkInput_v9_2
    ''' <summary>
    ''' This is the frame handed out by SendBegin and still waiting for SendEnd. SendEnd always
    ''' clears it, so each SendBegin obtains a fresh or pooled frame.
    ''' </summary>
    Dim m_Frame As IDeckLinkMutableVideoFrame
    Dim m_VideoBuffer As AVBuffer
    Dim m_AudioBuffer As AVBuffer

    Dim m_DM As _BMDDisplayMode = _BMDDisplayMode.bmdModeUnknown
    Dim m_PF As _BMDPixelFormat = _BMDPixelFormat.bmdFormat8BitYUV
    ''' <summary>
    ''' This is the audio sample-frame count for the current output frame. It is recomputed in every
    ''' SendBegin from the frame rate and m_Frames.
    ''' </summary>
    Dim m_Samples As Integer
    ''' <summary>
    ''' This counts the SendBegin calls and drives the 5-frame cadence in _GetNextSampleSize.
    ''' </summary>
    Dim m_Frames As Integer = 0
    Dim m_Type As AVChannelType
    ''' <summary>
    ''' The driver's callback thread fills these queues and Receive drains them, so every access
    ''' takes SyncLock on the queue itself.
    ''' </summary>
    Dim m_VideoQueue As Queue(Of IDeckLinkVideoInputFrame) = New Queue(Of IDeckLinkVideoInputFrame)()
    Dim m_AudioQueue As Queue(Of IDeckLinkAudioInputPacket) = New Queue(Of IDeckLinkAudioInputPacket)()
    Dim m_DataArrived As AutoResetEvent = New AutoResetEvent(False)
    ''' <summary>
    ''' These hold the frame and packet last returned by Receive. They stay alive until the next
    ''' Receive or disposal, because the video buffer points into the frame's memory.
    ''' </summary>
    Dim m_InputFrame As IDeckLinkVideoInputFrame = Nothing
    Dim m_Packet As IDeckLinkAudioInputPacket = Nothing
    Dim m_LowLatencyOutput As Boolean = False
    Dim m_OutputStarted As Boolean = False
    ''' <summary>
    ''' The scheduled-playout timeline is in units of 1/m_TimeScale seconds, with one frame lasting
    ''' m_Duration units. m_NextTime is where the next frame will be scheduled.
    ''' </summary>
    Dim m_Duration As Long
    Dim m_TimeScale As Long
    Dim m_NextTime As Long
    ''' <summary>
    ''' This queue holds the pooled output frames that are currently free. m_VideoOutList holds
    ''' every pooled frame, whether free or scheduled, so it owns them for release.
    ''' </summary>
    Dim m_VideoOutQueue As Queue(Of IDeckLinkVideoFrame) = New Queue(Of IDeckLinkVideoFrame)()
    Dim m_VideoOutList As List(Of IDeckLinkVideoFrame) = New List(Of IDeckLinkVideoFrame)()

    Dim m_TotalRenderAudio As Long = 0L
    ''' <summary>
    ''' 8 channels of 16-bit samples make 16 bytes per audio sample frame, and every byte size here
    ''' is the sample count times this value.
    ''' </summary>
    Const BLOCK_ALIGN As Integer = 16
    ''' <summary>
    ''' This many frames are pre-created for scheduled playout.
    ''' </summary>
    Const OUTPUT_BUFFER_FRAMES As Integer = 6
    Dim count As Integer = 0

    ''' <summary>
    ''' The device is queried as a configuration interface and the connector is set for the chosen
    ''' direction. An unlisted connector leaves the device setting unchanged. The frame rate is
    ''' checked before the display mode, so an unsupported rate throws the frame-rate error first.
    ''' </summary>
    Public Sub New(ByVal channel As DecklinkChannel, ByVal device As DeckLinkAPI.IDeckLink, ByVal typ As AVChannelType)
        MyBase.New(channel)
        m_Decklink = device
        m_Type = typ
        m_VideoBuffer = New AVBuffer()
        m_VideoBuffer.VideoFormat = channel.GetVideoFormat()
        Dim cfg As IDeckLinkConfiguration
        cfg = device

        If (typ = AVChannelType.Output) Then

            m_Output = m_Decklink
            ' Low-latency video output and no field flicker removal are set for output only,
            ' whatever LowLatencyOutput later holds.
            cfg.SetFlag(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigLowLatencyVideoOutput, 1)
            cfg.SetFlag(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigFieldFlickerRemoval, 0)
            Select Case channel.GetVideoConnector
                Case AVVideoConnector.HDMI
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoOutputConnection, _BMDVideoConnection.bmdVideoConnectionHDMI)
                Case AVVideoConnector.Component
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoOutputConnection, _BMDVideoConnection.bmdVideoConnectionComponent)
                Case AVVideoConnector.Composite
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoOutputConnection, _BMDVideoConnection.bmdVideoConnectionComposite)
                Case AVVideoConnector.SDI
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoOutputConnection, _BMDVideoConnection.bmdVideoConnectionSDI)
                Case AVVideoConnector.S_Video
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoOutputConnection, _BMDVideoConnection.bmdVideoConnectionSVideo)
            End Select
        Else
            m_Input = m_Decklink
            Select Case channel.GetVideoConnector
                Case AVVideoConnector.HDMI
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoInputConnection, _BMDVideoConnection.bmdVideoConnectionHDMI)
                Case AVVideoConnector.Component
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoInputConnection, _BMDVideoConnection.bmdVideoConnectionComponent)
                Case AVVideoConnector.Composite
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoInputConnection, _BMDVideoConnection.bmdVideoConnectionComposite)
                Case AVVideoConnector.SDI
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoInputConnection, _BMDVideoConnection.bmdVideoConnectionSDI)
                Case AVVideoConnector.S_Video
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoInputConnection, _BMDVideoConnection.bmdVideoConnectionSVideo)
            End Select
        End If

        m_DM = _GetDisplayMode(m_VideoBuffer.VideoFormat)

        _GetDurationAndTimeScale(m_VideoBuffer.VideoFormat, m_Duration, m_TimeScale)

        If m_DM = _BMDDisplayMode.bmdModeUnknown Then
            Throw New DecklinkException("Unsupported Video Format")
        End If
        m_AudioBuffer = _CreateAudioBuffer()
        m_Samples = m_AudioBuffer.Samples
    End Sub

    ''' <summary>
    ''' This must be set before StartStream, which picks the immediate or the scheduled output path
    ''' from it. SendEnd and StopStream branch on it again, so changing it while streaming mixes the
    ''' two paths.
    ''' </summary>
    Public Property LowLatencyOutput As Boolean
        Set(ByVal value As Boolean)
            m_LowLatencyOutput = value
        End Set
        Get
            Return m_LowLatencyOutput
        End Get
    End Property

    ''' <summary>
    ''' This expresses one frame as duration/timescale seconds. For example, 29.97 gives 1001/30000
    ''' s, about 33.37 ms, and 25 gives 1000/25000 = 40 ms. Rates are matched by exact equality with
    ''' these literals, and any other rate throws.
    ''' </summary>
    Private Sub _GetDurationAndTimeScale(ByVal v As AVVideoFormat, ByRef duration As Long, ByRef timescale As Long)
        Select Case v.FrameRate
            Case 50
                timescale = 50000
                duration = 1000
            Case 25
                timescale = 25000
                duration = 1000
            Case 30
                timescale = 30000
                duration = 1000
            Case 29.97F
                timescale = 30000
                duration = 1001
            Case 59.94F
                timescale = 60000
                duration = 1001
            Case 60
                timescale = 60000
                duration = 1000
            Case 24
                timescale = 24000
                duration = 1000
            Case 23.98F
                timescale = 24000
                duration = 1001
            Case Else
                Throw New DecklinkException("FrameRate Not Supported: " & v.FrameRate)
        End Select
    End Sub

    ''' <summary>
    ''' This maps height, width, rate and field format to a device display mode and returns
    ''' bmdModeUnknown when nothing matches. At 2160 lines, width 4096 selects the DCI modes, which
    ''' exist only for 25, 23.98 and 24. Any other 2160 width uses the UHD list. At 1080 lines, the
    ''' rates 25, 30 and 29.97 become interlaced modes unless the field format is progressive.
    ''' </summary>
    Private Function _GetDisplayMode(ByVal v As AVVideoFormat) As _BMDDisplayMode
        Select Case v.Dimensions.Height
            Case 2160
                If Not (v.Dimensions.Width = 4096) Then
                    Select Case v.FrameRate
                        Case 25
                            Return _BMDDisplayMode.bmdMode4K2160p25
                        Case 30
                            Return _BMDDisplayMode.bmdMode4K2160p30
                        Case 29.97F
                            Return _BMDDisplayMode.bmdMode4K2160p2997
                        Case 23.98F
                            Return _BMDDisplayMode.bmdMode4K2160p2398
                        Case 24
                            Return _BMDDisplayMode.bmdMode4K2160p24
                        Case 50
                            Return _BMDDisplayMode.bmdMode4K2160p50
                        Case 59.94F
                            Return _BMDDisplayMode.bmdMode4K2160p5994
                        Case 60
                            Return _BMDDisplayMode.bmdMode4K2160p60
                    End Select
                Else

                    Select Case v.FrameRate
                        Case 25
                            Return _BMDDisplayMode.bmdMode4kDCI25
                        Case 23.98F
                            Return _BMDDisplayMode.bmdMode4kDCI2398
                        Case 24
                            Return _BMDDisplayMode.bmdMode4kDCI24
                    End Select
                End If
            Case 1080
                Select Case v.FrameRate
                    Case 59.94F
                        Return _BMDDisplayMode.bmdModeHD1080p5994
                    Case 60
                        Return _BMDDisplayMode.bmdModeHD1080p6000
                    Case 50
                        Return _BMDDisplayMode.bmdModeHD1080p50
                    Case 25
                        If (v.FieldFormat = AVFieldFormat.Progressive) Then
                            Return _BMDDisplayMode.bmdModeHD1080p25
                        Else
                            Return _BMDDisplayMode.bmdModeHD1080i50
                        End If
                    Case 30
                        If (v.FieldFormat = AVFieldFormat.Progressive) Then
                            Return _BMDDisplayMode.bmdModeHD1080p30
                        Else
                            Return _BMDDisplayMode.bmdModeHD1080i6000
                        End If
                    Case 29.97F
                        If (v.FieldFormat = AVFieldFormat.Progressive) Then
                            Return _BMDDisplayMode.bmdModeHD1080p2997
                        Else
                            Return _BMDDisplayMode.bmdModeHD1080i5994
                        End If
                    Case 23.98F
                        Return _BMDDisplayMode.bmdModeHD1080p2398
                    Case 24
                        Return _BMDDisplayMode.bmdModeHD1080p24
                End Select
            Case 720
                Select Case v.FrameRate
                    Case 50
                        Return _BMDDisplayMode.bmdModeHD720p50
                    Case 59.94F
                        Return _BMDDisplayMode.bmdModeHD720p5994
                    Case 60
                        Return _BMDDisplayMode.bmdModeHD720p60
                End Select
            ' An SD height always yields a mode. Only progressive 50 (576) and progressive 59.94
            ' (480) select progressive modes, and every other combination falls back to the
            ' interlaced PAL or NTSC mode.
            Case 576
                If (v.FieldFormat = AVFieldFormat.Progressive) Then
                    If (v.FrameRate = 50) Then Return _BMDDisplayMode.bmdModePALp
                    Return _BMDDisplayMode.bmdModePAL
                End If
                Return _BMDDisplayMode.bmdModePAL
            Case 480
                If (v.FieldFormat = AVFieldFormat.Progressive) Then
                    If (v.FrameRate = 59.94F) Then Return _BMDDisplayMode.bmdModeNTSCp
                    Return _BMDDisplayMode.bmdModeNTSC
                End If
                If (v.FrameRate = 23.98F) Then Return _BMDDisplayMode.bmdModeNTSC2398
                Return _BMDDisplayMode.bmdModeNTSC

        End Select


        Return _BMDDisplayMode.bmdModeUnknown
    End Function

    ''' <summary>
    ''' This allocates a fixed 1 MiB unmanaged block that DisposeInternal frees, and picks an
    ''' initial sample count by rate band. A 25 fps stream gets 1920 samples, or 1920 × 16 = 30720
    ''' valid bytes. Receive and SendBegin later overwrite Samples per frame.
    ''' </summary>
    Private Function _CreateAudioBuffer() As AVBuffer
        Dim u As New AVBuffer
        u.AudioFormat = MyBase.Channel.GetAudioFormat()
        u.MemorySize = 1024 * 1024
        u.MemoryPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(u.MemorySize)
        Select Case m_VideoBuffer.VideoFormat.FrameRate
            Case Is > 30
                u.Samples = 960
            Case Is < 25
                u.Samples = 2400
            Case Else
                u.Samples = 1920
        End Select
        u.ValidMemorySize = u.Samples * BLOCK_ALIGN
        Return u
    End Function

    ''' <summary>
    ''' For input, RGBA colour space selects BGRA capture, and any other colour space selects 8-bit
    ''' YUV. Format detection is tried first. If the device rejects that call, video input is
    ''' enabled again without it, and only a second failure is reported with the mode name. The
    ''' callback is registered before StartStreams so the first frames are delivered.
    ''' </summary>
    Public Overrides Sub StartStream()
        If (m_Type = AVChannelType.Input) Then
            m_PF = _BMDPixelFormat.bmdFormat8BitYUV
            If (m_VideoBuffer.VideoFormat.ColorSpace = AVColorSpace.Rgba) Then
                m_PF = _BMDPixelFormat.bmdFormat8BitBGRA
            End If
            Try
                m_Input.EnableVideoInput(m_DM, m_PF, _BMDVideoInputFlags.bmdVideoInputEnableFormatDetection)
            Catch e As Exception
                Try
                    m_Input.EnableVideoInput(m_DM, m_PF, _BMDVideoInputFlags.bmdVideoInputFlagDefault)
                Catch e2 As Exception
                    Throw New DecklinkException("Selected Video Format is not supported by this device: " & m_DM.ToString() & vbCrLf & e2.Message)
                End Try
            End Try
            m_Input.EnableAudioInput(_BMDAudioSampleRate.bmdAudioSampleRate48kHz, _BMDAudioSampleType.bmdAudioSampleType16bitInteger, 8)
            m_Input.SetCallback(Me)
            m_Input.StartStreams()
        Else
            'OUTPUT
            Try
                m_Output.EnableVideoOutput(m_DM, _BMDVideoOutputFlags.bmdVideoOutputFlagDefault)
            Catch e As Exception
                Throw New DecklinkException("Selected Video Format is not supported by this device: " & m_DM.ToString() & vbCrLf & e.Message)
            End Try
            ' The immediate path writes audio as a continuous stream and resets the pacing state
            ' used by _WaitForFrame. It then blocks until the hardware clock is seen advancing.
            ' The scheduled path registers the completion callbacks and fills the frame pool
            ' before enabling timestamped audio.
            If (m_LowLatencyOutput) Then
                m_Output.EnableAudioOutput(_BMDAudioSampleRate.bmdAudioSampleRate48kHz, _BMDAudioSampleType.bmdAudioSampleType16bitInteger, 8, _BMDAudioOutputStreamType.bmdAudioOutputStreamContinuous)
                m_SkipAudio = False
                m_LastFrameStart = -1
                _WaitForClock()
            Else
                'Setup the Frame Buffers
                'Set Audio&Video Callbacks
                m_Output.SetScheduledFrameCompletionCallback(Me)
                m_Output.SetAudioCallback(Me)
                _CreateFrames()
                m_Output.EnableAudioOutput(_BMDAudioSampleRate.bmdAudioSampleRate48kHz, _BMDAudioSampleType.bmdAudioSampleType16bitInteger, 8, _BMDAudioOutputStreamType.bmdAudioOutputStreamTimestamped)
            End If


        End If
        MyBase.StartStream()
    End Sub
    Public Overrides Sub StopStream()
        If m_Type = AVChannelType.Input Then
            m_Input.StopStreams()
            m_Input.DisableAudioInput()
            m_Input.DisableVideoInput()
        Else
            ' Only scheduled playback has a timeline to stop. Resetting m_NextTime and
            ' m_OutputStarted makes the next StartStream restart playback at time 0.
            If Not m_LowLatencyOutput Then
                m_Output.StopScheduledPlayback(0, 0, 0)
                m_NextTime = 0
                m_OutputStarted = False
            End If
            m_Output.DisableVideoOutput()
            m_Output.DisableAudioOutput()
        End If
        MyBase.StopStream()
    End Sub


    ''' <summary>
    ''' Every pooled frame is released through m_VideoOutList, because the queue holds only the
    ''' frames free at this moment.
    ''' </summary>
    Private Sub _ClearFrames()

        If Not m_VideoOutList Is Nothing Then
            For Each f As IDeckLinkMutableVideoFrame In m_VideoOutList
                Marshal.ReleaseComObject(f)
            Next
            m_VideoOutList.Clear()
        End If
        If Not m_VideoOutQueue Is Nothing Then
            m_VideoOutQueue.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Video and audio are dequeued independently, so one call can yield only a frame, only a
    ''' packet, both or neither.
    ''' </summary>
    Private Sub _ReadNext()
        SyncLock m_VideoQueue
            If m_VideoQueue.Count > 0 Then m_InputFrame = m_VideoQueue.Dequeue()
        End SyncLock
        SyncLock m_AudioQueue
            If m_AudioQueue.Count > 0 Then m_Packet = m_AudioQueue.Dequeue()
        End SyncLock

    End Sub
    ''' <summary>
    ''' The frame and packet from the previous call are released first, so buffers returned earlier
    ''' become invalid here. If both queues are empty, the call waits up to 200 ms for a callback
    ''' and reads once more. Video and audio are assigned only when data was obtained, and otherwise
    ''' keep the caller's values. Timestamps use a 10,000,000 timescale, which is 100 ns ticks.
    ''' </summary>
    Public Overrides Sub Receive(ByRef video As AVBuffer, ByRef audio As AVBuffer)
        'Dispose previous frames
        If Not m_Packet Is Nothing Then
            Marshal.ReleaseComObject(m_Packet)
            m_Packet = Nothing
        End If
        If Not m_InputFrame Is Nothing Then
            Marshal.ReleaseComObject(m_InputFrame)
            m_InputFrame = Nothing
        End If

        _ReadNext()

        If m_Packet Is Nothing AndAlso m_InputFrame Is Nothing Then
            If m_DataArrived.WaitOne(200) Then
                _ReadNext()
            End If
        End If

        Dim t As Long
        If Not m_InputFrame Is Nothing Then
            m_VideoBuffer.MemoryPtr = IntPtr.Zero
            With m_InputFrame
                ' The video buffer is not copied. MemoryPtr points into the device frame, which
                ' stays alive in m_InputFrame until the next Receive.
                .GetBytes(m_VideoBuffer.MemoryPtr)
                If (Not m_VideoBuffer.MemoryPtr = IntPtr.Zero) Then
                    .GetStreamTime(m_VideoBuffer.Timestamp, t, 10000000)
                    m_VideoBuffer.ValidMemorySize = m_VideoBuffer.VideoFormat.Stride * m_VideoBuffer.VideoFormat.Dimensions.Height
                    video = m_VideoBuffer
                End If
            End With
        End If
        If (Not m_Packet Is Nothing) Then
            Dim pkPtr As IntPtr = IntPtr.Zero
            m_Packet.GetBytes(pkPtr)
            If Not pkPtr = IntPtr.Zero Then
                With m_Packet
                    .GetPacketTime(m_AudioBuffer.Timestamp, 10000000)
                    ' The audio is copied into the owned buffer, so its size is the reported
                    ' sample frames times 16 bytes. For example, 1920 samples give 30720 bytes,
                    ' well within the 1 MiB allocation.
                    m_AudioBuffer.Samples = .GetSampleFrameCount()
                    m_AudioBuffer.ValidMemorySize = m_AudioBuffer.Samples * BLOCK_ALIGN
                    Kernel32.CopyMemory(m_AudioBuffer.MemoryPtr, pkPtr, CUInt(m_AudioBuffer.ValidMemorySize))
                    audio = m_AudioBuffer
                End With
            End If
        End If


    End Sub
    ''' <summary>
    ''' The immediate path creates a new frame each time, and SendEnd releases it. The scheduled
    ''' path takes a free pooled frame, and Dequeue throws if none is free, so the pool depends on
    ''' ScheduledFrameCompleted returning frames.
    ''' </summary>
    Private Function _GetFrame() As IDeckLinkMutableVideoFrame
        Dim f As IDeckLinkMutableVideoFrame = Nothing
        If (m_LowLatencyOutput) Then
            m_Output.CreateVideoFrame(m_VideoBuffer.VideoFormat.Dimensions.Width, m_VideoBuffer.VideoFormat.Dimensions.Height, m_VideoBuffer.VideoFormat.Stride, _BMDPixelFormat.bmdFormat8BitYUV, _BMDFrameFlags.bmdFrameFlagDefault, f)
            Return f
        Else
            SyncLock m_VideoOutQueue
                f = m_VideoOutQueue.Dequeue()
            End SyncLock
            Return f
        End If
    End Function

    Private Sub _ReturnFrame(ByVal f As IDeckLinkMutableVideoFrame)
        SyncLock m_VideoOutQueue
            m_VideoOutQueue.Enqueue(f)
        End SyncLock
    End Sub
    Dim m_SkipAudio As Boolean = False 'Used to avoid AudioClicking in LowLatencyMode if audio card doesn't return all samples directly
    ''' <summary>
    ''' A pending frame is reused if one exists. MemoryPtr is pointed at the frame's own memory so
    ''' the caller writes pixels straight into it, and the valid size is stride × height. For
    ''' example, a stride of 3840 at 1080 lines gives 4,147,200 bytes. The audio count comes from
    ''' the cadence before m_Frames is incremented, so the first frame uses index 0.
    ''' </summary>
    Public Overrides Sub SendBegin(ByRef video As AVBuffer, ByRef audio As AVBuffer)

        If m_Frame Is Nothing Then
            m_Frame = _GetFrame()
        End If
        With m_Frame
            .GetBytes(m_VideoBuffer.MemoryPtr)
            m_VideoBuffer.ValidMemorySize = m_VideoBuffer.VideoFormat.Stride * m_VideoBuffer.VideoFormat.Dimensions.Height
        End With


        m_Samples = _GetNextSampleSize()
        If m_Samples < 0 Then m_Samples = 0
        m_AudioBuffer.Samples = m_Samples
        m_AudioBuffer.ValidMemorySize = m_AudioBuffer.Samples * BLOCK_ALIGN
        video = m_VideoBuffer
        audio = m_AudioBuffer
        m_Frames += 1
    End Sub

    Private Sub _CreateFrames()
        If (m_VideoOutQueue.Count = 0) Then
            Dim f As IDeckLinkMutableVideoFrame
            For i As Integer = 1 To OUTPUT_BUFFER_FRAMES
                f = Nothing
                m_Output.CreateVideoFrame(m_VideoBuffer.VideoFormat.Dimensions.Width, m_VideoBuffer.VideoFormat.Dimensions.Height, m_VideoBuffer.VideoFormat.Stride, _BMDPixelFormat.bmdFormat8BitYUV, _BMDFrameFlags.bmdFrameFlagDefault, f)
                m_VideoOutQueue.Enqueue(f)
                m_VideoOutList.Add(f)
            Next
        End If
    End Sub


    ''' <summary>
    ''' This returns the 48 kHz sample count for the frame at position m_Frames mod 5. Fractional
    ''' rates alternate counts so that each 5 frames sum exactly. At 59.94, 800.8 samples per frame
    ''' becomes 800 + 4×801 = 4004. At 29.97, 1601.6 becomes 3×1602 + 2×1601 = 8008. At 23.98 every
    ''' frame gets 2002. Unlisted rates give 0.
    ''' </summary>
    Private Function _GetNextSampleSize() As Integer
        Dim i As Integer = m_Frames Mod 5
        Select Case m_VideoBuffer.VideoFormat.FrameRate
            Case 60
                Return 800
            Case 59.94F
                Select Case i
                    Case 0
                        Return 800
                    Case 1, 2, 3, 4
                        Return 801
                End Select
            Case 50
                Return 960
            Case 30
                Return 1600
            Case 29.97F
                Select Case i
                    Case 0, 2, 4
                        Return 1602
                    Case 1, 3
                        Return 1601
                End Select
            Case 25
                Return 1920
            Case 24
                Return 2000
            Case 23.98F
                Return 2002
        End Select
        Return 0
    End Function

    Public Overrides Sub SendEnd()
        If Not m_Frame Is Nothing Then
            Try
                ' Immediate path: the frame is shown only if a new frame period began in time. If
                ' the device accepts fewer audio samples than offered, the next frame's audio is
                ' skipped so the device buffer can drain, and writing resumes on the frame after.
                If m_LowLatencyOutput Then
                    If _WaitForFrame() Then
                        m_Output.DisplayVideoFrameSync(m_Frame)
                        If Not m_SkipAudio Then
                            Dim samplesWritten As UInteger = 0
                            m_Output.WriteAudioSamplesSync(m_AudioBuffer.MemoryPtr, m_AudioBuffer.Samples, samplesWritten)
                            If samplesWritten < m_AudioBuffer.Samples Then m_SkipAudio = True
                        Else
                            m_SkipAudio = False
                        End If
                    End If
                Else
                    ' Scheduled path: cnt counts the pooled frames still free, excluding m_Frame.
                    ' A frame is scheduled only while at least one other buffer is free. Otherwise
                    ' it goes back to the pool unshown.
                    Dim cnt As Integer = 0
                    SyncLock m_VideoOutQueue
                        cnt = m_VideoOutQueue.Count
                    End SyncLock
                    If (cnt > 0) Then
                        Dim schedTime As Long = 0
                        ' Once playback runs, m_NextTime is pushed past the current stream time
                        ' plus one frame, so a late frame is not scheduled in the past. For
                        ' example, with duration 1000, schedTime 5200 and m_NextTime 4000, it
                        ' steps to 7000. The frame is scheduled there, and 8000 is kept for the
                        ' next frame.
                        If m_OutputStarted Then
                            m_Output.GetScheduledStreamTime(m_TimeScale, schedTime, 0)
                            Dim i As Integer = 0
                            While m_NextTime <= (schedTime + m_Duration)
                                m_NextTime += m_Duration
                                i += 1
                            End While
                        Else
                            ' The first scheduled frame starts playback at m_NextTime, which is 0
                            ' after StartStream or StopStream, and is then scheduled at that same
                            ' time.
                            m_Output.StartScheduledPlayback(m_NextTime, m_TimeScale, 1.0)
                            m_OutputStarted = True
                        End If
                        Dim written As UInteger = 0

                        'Schedule Video
                        m_Output.ScheduleVideoFrame(m_Frame, m_NextTime, m_Duration, m_TimeScale)
                        'Schedule Audio
                        m_Output.ScheduleAudioSamples(m_AudioBuffer.MemoryPtr, m_AudioBuffer.Samples, m_NextTime, m_TimeScale, written)

                        m_NextTime += m_Duration
                    Else
                        _ReturnFrame(m_Frame)
                    End If
                End If
            Finally
                ' Only frames created by the immediate path are released here. Pooled frames stay
                ' alive for reuse and are released in _ClearFrames.
                If m_LowLatencyOutput Then
                    Marshal.ReleaseComObject(m_Frame)
                End If
                m_Frame = Nothing
            End Try
        End If
    End Sub


    Dim m_LastFrameStart As Long = -1
    ''' <summary>
    ''' The clock is read in milliseconds. ref - sync is the hardware time minus the time already
    ''' spent in the current frame, which is when the current frame began. If that start has not
    ''' moved since the last call, the loop polls every 2 ms until it is more than 4 ms past the
    ''' last start. It gives up and returns False after about two frame periods.
    ''' </summary>
    Private Function _WaitForFrame() As Boolean
        Dim ts As Long = 1000
        Dim ref As Long = 0
        Dim sync As Long = 0
        Dim period As Long = 0
        m_Output.GetHardwareReferenceClock(ts, ref, sync, period)
        Dim now As Long = ref - sync
        If (m_LastFrameStart = -1) Then
            m_LastFrameStart = now
        End If
        Dim diff As Long = now - m_LastFrameStart
        If (diff <= 1) Then
            'Spinlock is ok since interval is very short
            Dim spinCnt As Integer = (period * 2)
            While now <= m_LastFrameStart + 4
                System.Threading.Thread.Sleep(2)
                spinCnt -= 2
                If (spinCnt < 0) Then
                    Return False
                End If
                m_Output.GetHardwareReferenceClock(ts, ref, sync, period)
                now = ref - sync
            End While
        ElseIf (diff > period + 4) Then
            'Hopeless, we missed a frame! Just return
        End If
        m_LastFrameStart = now

        Return True
    End Function
    ''' <summary>
    ''' This waits, polling every 2 ms, until the hardware clock moves past its first reading. It
    ''' throws after about 250 polls, roughly 500 ms.
    ''' </summary>
    Private Sub _WaitForClock()
        Dim s As Long = GetHardwareClock()
        Dim s2 As Long = s
        Dim cnt As Integer = 500
        While (s2 <= s)
            System.Threading.Thread.Sleep(2)
            cnt -= 2
            If (cnt < 0) Then
                Throw New DecklinkException("Timed out waiting for Decklink Clock")
            End If
            s2 = GetHardwareClock()

        End While
    End Sub
    ''' <summary>
    ''' The clock is read from m_Output with a 10,000,000 timescale, giving 100 ns ticks, so an
    ''' output stream is required.
    ''' </summary>
    Public Overrides Function GetHardwareClock() As Long
        Dim ts As Long = 10000000
        Dim r As Long = 0
        Dim s As Long = 0
        Dim p As Long = 0
        m_Output.GetHardwareReferenceClock(ts, r, s, p)
        Return r
    End Function
    ''' <summary>
    ''' Cleanup runs only when a device interface was set, and errors from StopStream are ignored so
    ''' that release continues. Unmanaged audio memory is freed and queued COM objects are drained
    ''' and released. The interfaces are cleared before the frame pool is released.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If Not m_Output Is Nothing Or Not m_Input Is Nothing Then
            Try
                StopStream()
            Catch ex As Exception
            End Try
            If Not m_DataArrived Is Nothing Then
                m_DataArrived.Close()
                m_DataArrived = Nothing
            End If
            If Not m_AudioBuffer Is Nothing Then
                Marshal.FreeCoTaskMem(m_AudioBuffer.MemoryPtr)
                m_AudioBuffer = Nothing
            End If

            If Not m_VideoQueue Is Nothing Then
                SyncLock m_VideoQueue
                    Do While (m_VideoQueue.Count > 0)
                        Marshal.ReleaseComObject(m_VideoQueue.Dequeue())
                    Loop
                End SyncLock
                m_VideoQueue = Nothing
            End If

            If Not m_AudioQueue Is Nothing Then
                SyncLock m_AudioQueue
                    Do While (m_AudioQueue.Count > 0)
                        Marshal.ReleaseComObject(m_AudioQueue.Dequeue())
                    Loop
                End SyncLock
                m_AudioQueue = Nothing
            End If
            If Not m_Packet Is Nothing Then
                Marshal.ReleaseComObject(m_Packet)
                m_Packet = Nothing
            End If
            If Not m_InputFrame Is Nothing Then
                Marshal.ReleaseComObject(m_InputFrame)
                m_InputFrame = Nothing
            End If
            m_Output = Nothing
            m_Input = Nothing
            _ClearFrames()
        End If

        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' The new mode is converted to a format and mapped back, and the channel is told only when
    ''' that round trip gives the same known mode. The display mode object is released in every
    ''' case, and 0 is always returned to the driver.
    ''' </summary>
    Public Function VideoInputFormatChanged(ByVal notificationEvents As _BMDVideoInputFormatChangedEvents, ByVal newDisplayMode As IDeckLinkDisplayMode, ByVal detectedSignalFlags As _BMDDetectedVideoInputFormatFlags) As Integer Implements IDeckLinkInputCallback.VideoInputFormatChanged

        Try
            Dim dm As _BMDDisplayMode = newDisplayMode.GetDisplayMode()
            If Not (dm = m_DM) Then
                Dim dm2 As _BMDDisplayMode
                Dim f As AVVideoFormat = _GetAVFormat(dm, m_VideoBuffer.VideoFormat.ColorSpace)
                dm2 = _GetDisplayMode(f)
                If dm2 = dm AndAlso Not dm = _BMDDisplayMode.bmdModeUnknown Then
                    Dim ch As DecklinkChannel = m_Channel
                    ch.SetFormatChanged(f)
                End If
            End If

        Catch e As Exception
        Finally
            Marshal.ReleaseComObject(newDisplayMode)
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' This runs on the driver's thread. The frame and packet are queued separately, and the event
    ''' wakes a Receive blocked in WaitOne. An AutoResetEvent keeps at most one pending signal, but
    ''' Receive takes only one item per call anyway. Any exception makes the callback return 1.
    ''' </summary>
    Public Function VideoInputFrameArrived(ByVal videoFrame As IDeckLinkVideoInputFrame, ByVal audioPacket As IDeckLinkAudioInputPacket) As Integer Implements IDeckLinkInputCallback.VideoInputFrameArrived
        Try
            If Not videoFrame Is Nothing Then
                SyncLock m_VideoQueue
                    m_VideoQueue.Enqueue(videoFrame)
                End SyncLock
            End If
            If Not audioPacket Is Nothing Then
                SyncLock m_AudioQueue
                    m_AudioQueue.Enqueue(audioPacket)
                End SyncLock
            End If
            m_DataArrived.Set()
        Catch e As Exception
            Return 1
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' A shown or dropped frame goes back into the free pool, whatever the result value, which lets
    ''' SendEnd keep scheduling.
    ''' </summary>
    Public Sub ScheduledFrameCompleted(ByVal completedFrame As IDeckLinkVideoFrame, ByVal result As _BMDOutputFrameCompletionResult) Implements IDeckLinkVideoOutputCallback.ScheduledFrameCompleted
        SyncLock m_VideoOutQueue
            m_VideoOutQueue.Enqueue(completedFrame)
        End SyncLock
    End Sub
    Public Sub ScheduledPlaybackHasStopped() Implements IDeckLinkVideoOutputCallback.ScheduledPlaybackHasStopped

    End Sub

    ''' <summary>
    ''' This only counts the driver's audio callbacks, since audio is scheduled directly in SendEnd.
    ''' </summary>
    Public Sub RenderAudioSamples(ByVal preroll As Integer) Implements IDeckLinkAudioOutputCallback.RenderAudioSamples
        m_TotalRenderAudio += 1
    End Sub
End Class
End Namespace
