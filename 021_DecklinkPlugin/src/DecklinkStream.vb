' Bridges an AVStream to a DeckLink device for either capture or playback, chosen when the stream
' is constructed. Capture runs through the device's input callback, which queues video frames and
' audio packets and signals an event. Receive takes one of each and exposes them as AVBuffers,
' keeping the COM objects until the next call. Playback runs as a SendBegin/SendEnd pair per
' frame: SendBegin hands out frame memory and an audio sample count. SendEnd then either displays
' synchronously against the hardware clock (low-latency mode) or schedules the frame on a
' timeline, using a fixed pool of frames that the completion callback refills. StartStream sets up
' pixel format, converter and keyer before any send or receive, and StopStream and DisposeInternal
' undo that setup.
Imports AVSDK
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports DecklinkPlugin.DeckLinkAPI
Imports System.Threading

Partial Public Class DecklinkStream
    Inherits AVStream
    Implements IDeckLinkInputCallback
    Implements IDeckLinkVideoOutputCallback
    Implements IDeckLinkAudioOutputCallback

    Private m_Decklink As IDeckLink
    ''' <summary>
    ''' Only one of these two is set: m_Output when the constructor's typ is 1, m_Input otherwise.
    ''' Methods branch on the stream type to decide which one to touch.
    ''' </summary>
    Private m_Output As IDeckLinkOutput
    Private m_Input As IDeckLinkInput
    ''' <summary>
    ''' Frame being filled between SendBegin and SendEnd; SendEnd always resets it to Nothing, so
    ''' the next SendBegin fetches a fresh one.
    ''' </summary>
    Private m_Frame As IDeckLinkMutableVideoFrame
    ''' <summary>
    ''' Reused for every frame; its MemoryPtr is repointed at device-owned frame memory and never
    ''' owns memory itself.
    ''' </summary>
    Private m_VideoBuffer As AVBuffer
    ''' <summary>
    ''' Owns a 1 MiB unmanaged block allocated in _CreateAudioBuffer and freed in DisposeInternal;
    ''' received audio is copied into it and sent audio is read from it.
    ''' </summary>
    Private m_AudioBuffer As AVBuffer
    Private m_DM As _BMDDisplayMode = _BMDDisplayMode.bmdModeUnknown
    Private m_PF As _BMDPixelFormat = _BMDPixelFormat.bmdFormat8BitYUV
    Private m_Samples As Integer
    ''' <summary>
    ''' Counts SendBegin calls; its value modulo 5 selects the per-frame audio cadence in
    ''' _GetNextSampleSize.
    ''' </summary>
    Private m_Frames As Integer = 0
    Private m_Type As AVChannelType
    ''' <summary>
    ''' Filled by the input callback thread and drained by Receive, so every access is made under
    ''' SyncLock on the queue itself.
    ''' </summary>
    Private m_VideoQueue As New Queue(Of IDeckLinkVideoInputFrame)
    Private m_AudioQueue As New Queue(Of IDeckLinkAudioInputPacket)
    ''' <summary>
    ''' Set by the callback after each arrival, so Receive can wait with a timeout instead of
    ''' spinning while both queues are empty.
    ''' </summary>
    Private m_DataArrived As New AutoResetEvent(False)
    ''' <summary>
    ''' The frame and packet most recently handed out by Receive. They stay referenced so that the
    ''' video buffer's pointer into frame memory remains usable until the next Receive releases
    ''' them.
    ''' </summary>
    Private m_InputFrame As IDeckLinkVideoInputFrame = Nothing
    Private m_Packet As IDeckLinkAudioInputPacket = Nothing
    ''' <summary>
    ''' Read by StartStream, StopStream, _GetFrame and SendEnd, which must all agree on the mode, so
    ''' it has to be set before StartStream and left unchanged while streaming.
    ''' </summary>
    Private m_LowLatencyOutput As Boolean = False
    ''' <summary>
    ''' False until the first scheduled frame starts playback in SendEnd; reset by StopStream.
    ''' </summary>
    Private m_OutputStarted As Boolean = False
    ''' <summary>
    ''' Frame length and clock rate in the same units, so Duration/TimeScale is the frame period in
    ''' seconds, e.g. 1001/30000 for 29.97.
    ''' </summary>
    Private m_Duration As Long
    Private m_TimeScale As Long
    ''' <summary>
    ''' Start time, in TimeScale units, at which the next scheduled frame will be placed.
    ''' </summary>
    Private m_NextTime As Long
    ''' <summary>
    ''' Pool of output frames free to be filled; _GetFrame takes from it, and
    ''' ScheduledFrameCompleted returns frames to it from the driver's thread.
    ''' </summary>
    Private m_VideoOutQueue As New Queue(Of IDeckLinkVideoFrame)
    ''' <summary>
    ''' Every frame ever put in the pool, including ones currently scheduled, so _ClearFrames can
    ''' release all of them wherever they are.
    ''' </summary>
    Private m_VideoOutList As New List(Of IDeckLinkVideoFrame)
    ''' <summary>
    ''' Incremented by RenderAudioSamples on each callback.
    ''' </summary>
    Private m_TotalRenderAudio As Long = 0

    ''' <summary>
    ''' Size of the scheduled-playback pool, which bounds how many frames can be queued ahead on the
    ''' device.
    ''' </summary>
    Private Const OUTPUT_BUFFER_FRAMES As Integer = 6

    ''' <summary>
    ''' Format the caller writes in; it differs from m_PF only when StartStream enables 10-bit
    ''' conversion.
    ''' </summary>
    Private m_SourcePF As _BMDPixelFormat = _BMDPixelFormat.bmdFormat8BitYUV
    ''' <summary>
    ''' Created only for 10-bit conversion: m_ConverterFrame holds the caller's picture in the
    ''' source format, and SendEnd converts it into m_Frame.
    ''' </summary>
    Private m_Converter As CDeckLinkVideoConversion
    Private m_ConverterFrame As IDeckLinkMutableVideoFrame

    Private count As Integer = 0

    ''' <summary>
    ''' A typ of 1 takes the output branch and any other value takes the input branch. Either way,
    ''' the channel's connector is applied to the matching connection setting, and a connector
    ''' outside the five listed leaves the device setting untouched.
    ''' </summary>
    Public Sub New(ByVal channel As DecklinkChannel, ByVal device As IDeckLink, ByVal typ As AVChannelType)
        MyBase.New(channel)
        m_Decklink = device
        m_Type = typ
        m_VideoBuffer = New AVBuffer
        m_VideoBuffer.VideoFormat = channel.GetVideoFormat
        ' Casting the device to IDeckLinkConfiguration queries that interface on the same COM
        ' object.
        Dim cfg As IDeckLinkConfiguration = device
        If typ = 1 Then
            m_Output = m_Decklink
            ' Output enables the device's low-latency output option and turns off field flicker
            ' removal before any output is enabled.
            cfg.SetFlag(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigLowLatencyVideoOutput, CType(1, Short))
            cfg.SetFlag(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigFieldFlickerRemoval, CType(0, Short))

            Select Case channel.GetVideoConnector
                Case AVVideoConnector.HDMI
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoOutputConnection, _BMDVideoConnection.bmdVideoConnectionHDMI)
                Case AVVideoConnector.Component
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoOutputConnection, _BMDVideoConnection.bmdVideoConnectionComponent)
                Case AVVideoConnector.Composite
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoOutputConnection, _BMDVideoConnection.bmdVideoConnectionComposite)
                Case AVVideoConnector.SDI
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoOutputConnection, _BMDVideoConnection.bmdVideoConnectionSDI)
                Case AVVideoConnector.SVideo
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
                Case AVVideoConnector.SVideo
                    cfg.SetInt(_BMDDeckLinkConfigurationID.bmdDeckLinkConfigVideoInputConnection, _BMDVideoConnection.bmdVideoConnectionSVideo)
            End Select
        End If
        ' Resolves the DeckLink mode from the channel's format; Unknown means no mode matches.
        m_DM = _GetDisplayMode(m_VideoBuffer.VideoFormat)
        ' This throws for an unlisted frame rate before the mode check below, so such a rate
        ' reports "FrameRate Not Supported" rather than "Unsupported Video Format".
        _GetDurationAndTimeScale(m_VideoBuffer.VideoFormat, m_Duration, m_TimeScale)
        If m_DM = _BMDDisplayMode.bmdModeUnknown Then
            Throw New DecklinkException("Unsupported Video Format")
        End If
        ' Must follow the video buffer setup, because _CreateAudioBuffer reads the video frame
        ' rate to pick its default sample count.
        m_AudioBuffer = _CreateAudioBuffer()
        m_Samples = m_AudioBuffer.Samples
    End Sub

    ''' <summary>
    ''' Selects synchronous, clock-paced output instead of scheduled playback, and is read again at
    ''' StartStream, SendEnd and StopStream.
    ''' </summary>
    Public Property LowLatencyOutput() As Boolean
        Get
            Return m_LowLatencyOutput
        End Get
        Set(ByVal value As Boolean)
            m_LowLatencyOutput = value
        End Set
    End Property

    ''' <summary>
    ''' Gives the frame period as duration over timescale, matching rates by exact equality.
    ''' Fractional rates use 1001 over a multiple of 1000, e.g. 59.94 gives 1001/60000 ≈ 16.68 ms,
    ''' while whole rates use 1000 over rate×1000, e.g. 25 gives 1000/25000 = 40 ms.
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
            Case 120
                timescale = 120000
                duration = 1000
            Case 100
                timescale = 100000
                duration = 1000
            Case 119.88F
                timescale = 120000
                duration = 1001
            ' Any other rate throws, so the constructor never reaches the display-mode check for
            ' it.
            Case Else
                Throw New DecklinkException("FrameRate Not Supported: " & v.FrameRate)
        End Select
    End Sub

    ''' <summary>
    ''' Looks up the mode by height, then width, then frame rate, comparing rates by exact equality.
    ''' A combination with no matching branch falls out of the Select and returns bmdModeUnknown,
    ''' which the constructor turns into an exception.
    ''' </summary>
    Private Function _GetDisplayMode(ByVal v As AVVideoFormat) As _BMDDisplayMode

        Select Case v.Dimensions.Height
            Case 4320
                If v.Dimensions.Width = 7680 Then
                    Select Case v.FrameRate
                        Case 25
                            Return _BMDDisplayMode.bmdMode8K4320p25
                        Case 30
                            Return _BMDDisplayMode.bmdMode8K4320p30
                        Case 29.97F
                            Return _BMDDisplayMode.bmdMode8K4320p2997
                        Case 23.98F
                            Return _BMDDisplayMode.bmdMode8K4320p2398
                        Case 24
                            Return _BMDDisplayMode.bmdMode8K4320p24
                        Case 50
                            Return _BMDDisplayMode.bmdMode8K4320p50
                        Case 59.94F
                            Return _BMDDisplayMode.bmdMode8K4320p5994
                        Case 60
                            Return _BMDDisplayMode.bmdMode8K4320p60
                    End Select
                End If

            Case 2160
                ' Width 4096 selects the DCI modes; any other width at height 2160 is treated as
                ' UHD.
                If v.Dimensions.Width = 4096 Then
                    Select Case v.FrameRate
                        Case 25
                            Return _BMDDisplayMode.bmdMode4kDCI25
                        Case 23.98F
                            Return _BMDDisplayMode.bmdMode4kDCI2398
                        Case 24
                            Return _BMDDisplayMode.bmdMode4kDCI24
                        Case 100
                            Return _BMDDisplayMode.bmdMode4kDCI100
                        Case 119.88F
                            Return _BMDDisplayMode.bmdMode4kDCI11988
                        Case 120
                            Return _BMDDisplayMode.bmdMode4kDCI120
                    End Select
                Else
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
                        Case 100
                            Return _BMDDisplayMode.bmdMode4K2160p100
                        Case 119.88F
                            Return _BMDDisplayMode.bmdMode4K2160p11988
                        Case 120
                            Return _BMDDisplayMode.bmdMode4K2160p120
                    End Select
                End If

            Case 1200
                Select Case v.Dimensions.Width
                    Case 1920
                        Select Case v.FrameRate
                            Case 50
                                Return _BMDDisplayMode.bmdMode1920x1200p50
                            Case 60
                                Return _BMDDisplayMode.bmdMode1920x1200p60
                        End Select
                    Case 1600
                        Select Case v.FrameRate
                            Case 50
                                Return _BMDDisplayMode.bmdMode1600x1200p50
                            Case 60
                                Return _BMDDisplayMode.bmdMode1600x1200p60
                        End Select
                End Select

            Case 1440

                Select Case v.Dimensions.Width
                    Case 1920
                        Select Case v.FrameRate
                            Case 50
                                Return _BMDDisplayMode.bmdMode1920x1440p50
                            Case 60
                                Return _BMDDisplayMode.bmdMode1920x1440p60
                        End Select
                    Case 2560
                        Select Case v.FrameRate
                            Case 50
                                Return _BMDDisplayMode.bmdMode2560x1440p50
                            Case 60
                                Return _BMDDisplayMode.bmdMode2560x1440p60
                        End Select
                End Select

            Case 900

                Select Case v.Dimensions.Width
                    Case 1440
                        Select Case v.FrameRate
                            Case 50
                                Return _BMDDisplayMode.bmdMode1440x900p50
                            Case 60
                                Return _BMDDisplayMode.bmdMode1440x900p60
                        End Select
                End Select

            Case 1600
                Select Case v.Dimensions.Width
                    Case 2560
                        Select Case v.FrameRate
                            Case 50
                                Return _BMDDisplayMode.bmdMode2560x1600p50
                            Case 60
                                Return _BMDDisplayMode.bmdMode2560x1600p60
                        End Select
                End Select

            Case 1080

                Select Case v.Dimensions.Width
                    Case 1440
                        Select Case v.FrameRate
                            Case 50
                                Return _BMDDisplayMode.bmdMode1440x1080p50
                            Case 60
                                Return _BMDDisplayMode.bmdMode1440x1080p60
                        End Select
                    Case 1920
                        Select Case v.FrameRate
                            Case 59.94F
                                Return _BMDDisplayMode.bmdModeHD1080p5994
                            Case 60
                                Return _BMDDisplayMode.bmdModeHD1080p6000
                            Case 50
                                Return _BMDDisplayMode.bmdModeHD1080p50
                            Case 25
                                ' For 25, 30 and 29.97 the field format picks progressive or
                                ' interlaced. The interlaced mode is named by field rate, so 25
                                ' maps to 1080i50 and 29.97 to 1080i5994.
                                If v.FieldFormat = AVFieldFormat.None Then
                                    Return _BMDDisplayMode.bmdModeHD1080p25
                                Else
                                    Return _BMDDisplayMode.bmdModeHD1080i50
                                End If
                            Case 30
                                If v.FieldFormat = AVFieldFormat.None Then
                                    Return _BMDDisplayMode.bmdModeHD1080p30
                                Else
                                    Return _BMDDisplayMode.bmdModeHD1080i6000
                                End If
                            Case 29.97F
                                If v.FieldFormat = AVFieldFormat.None Then
                                    Return _BMDDisplayMode.bmdModeHD1080p2997
                                Else
                                    Return _BMDDisplayMode.bmdModeHD1080i5994
                                End If
                            Case 23.98F
                                Return _BMDDisplayMode.bmdModeHD1080p2398
                            Case 24
                                Return _BMDDisplayMode.bmdModeHD1080p24
                            Case 100
                                Return _BMDDisplayMode.bmdModeHD1080p100
                            Case 119.88F
                                Return _BMDDisplayMode.bmdModeHD1080p11988
                            Case 120
                                Return _BMDDisplayMode.bmdModeHD1080p120
                        End Select
                End Select

            ' Width is not checked for 720-line formats.
            Case 720

                Select Case v.FrameRate
                    Case 50
                        Return _BMDDisplayMode.bmdModeHD720p50
                    Case 59.94F
                        Return _BMDDisplayMode.bmdModeHD720p5994
                    Case 60
                        Return _BMDDisplayMode.bmdModeHD720p60
                End Select
            ' 576 lines always maps to a PAL mode: progressive only when there is no field format
            ' and the rate is exactly 50, interlaced PAL otherwise.
            Case 576
                If v.FieldFormat = AVFieldFormat.None Then
                    If v.FrameRate = 50 Then
                        Return _BMDDisplayMode.bmdModePALp
                    Else
                        Return _BMDDisplayMode.bmdModePAL
                    End If
                Else
                    Return _BMDDisplayMode.bmdModePAL
                End If
            ' 480 lines always maps to an NTSC mode. It is progressive only at 59.94 with no field
            ' format, the 2398 variant only at 23.98 with a field format, and plain NTSC
            ' otherwise.
            Case 480
                If v.FieldFormat = AVFieldFormat.None Then
                    If v.FrameRate = 59.94F Then
                        Return _BMDDisplayMode.bmdModeNTSCp
                    Else
                        Return _BMDDisplayMode.bmdModeNTSC
                    End If
                Else
                    If v.FrameRate = 23.98F Then
                        Return _BMDDisplayMode.bmdModeNTSC2398
                    Else
                        Return _BMDDisplayMode.bmdModeNTSC
                    End If
                End If
        End Select

        Return _BMDDisplayMode.bmdModeUnknown
    End Function

    ''' <summary>
    ''' Allocates a fixed 1 MiB unmanaged block and sets a default sample count from the video rate:
    ''' above 30 fps gives 960, below 25 gives 2400, and 25 to 30 gives 1920. Valid bytes are
    ''' samples × channels × 2 for 16-bit samples, e.g. 1920 samples of 2 channels is 7680 bytes.
    ''' </summary>
    Private Function _CreateAudioBuffer() As AVBuffer
        Dim buffer As New AVBuffer
        buffer.AudioFormat = Channel.GetAudioFormat
        buffer.MemorySize = 1048576
        buffer.MemoryPtr = Marshal.AllocCoTaskMem(buffer.MemorySize)

        Select Case m_VideoBuffer.VideoFormat.FrameRate
            Case Is > 30
                buffer.Samples = 40 * 24
            Case Is < 25
                buffer.Samples = 1600 * 3 / 2
            Case Else
                buffer.Samples = 1600 * 1.2
        End Select
        buffer.ValidMemorySize = buffer.Samples * buffer.AudioFormat.Channels * 2
        Return buffer
    End Function

    ''' <summary>
    ''' Picks 8-bit BGRA for RGB formats and 8-bit YUV otherwise, then configures the input or
    ''' output side. On output, the low-latency setting decides whether a frame pool and timestamped
    ''' audio are set up or the hardware clock is awaited.
    ''' </summary>
    Public Overrides Sub StartStream()

        m_PF = _BMDPixelFormat.bmdFormat8BitYUV
        If m_VideoBuffer.VideoFormat.ColorSpace = AVColorSpace.RGB Then
            m_PF = _BMDPixelFormat.bmdFormat8BitBGRA
        End If
        m_SourcePF = m_PF

        If m_Type = AVChannelType.Input Then
            Try
                ' Format detection is tried first; if the device rejects that flag, input is
                ' enabled again without it, and only a second failure is reported.
                m_Input.EnableVideoInput(m_DM, m_PF, _BMDVideoInputFlags.bmdVideoInputEnableFormatDetection)
            Catch ex As Exception
                Try
                    m_Input.EnableVideoInput(m_DM, m_PF, _BMDVideoInputFlags.bmdVideoInputFlagDefault)
                Catch ex2 As Exception
                    Throw New DecklinkException("Selected Video Format is not supported by this device: " & m_DM.ToString & vbCrLf & ex2.Message)
                End Try
            End Try
            ' Audio is fixed at 48 kHz 16-bit, matching the 2 bytes per sample assumed wherever
            ' ValidMemorySize is computed.
            m_Input.EnableAudioInput(_BMDAudioSampleRate.bmdAudioSampleRate48kHz, _BMDAudioSampleType.bmdAudioSampleType16bitInteger, m_Channel.GetAudioFormat.Channels)
            ' The callback is registered before StartStreams so that arriving frames have a
            ' receiver.
            m_Input.SetCallback(Me)
            m_Input.StartStreams()
        Else
            Dim ch As DecklinkChannel = m_Channel
            ' Comparing m_Flags with itself OR a flag is true exactly when that flag bit is
            ' already set.
            If ch.m_Flags = (ch.m_Flags Or DecklinkOptionFlags.DecklinkConvert10bit) Then
                ' With conversion, the device frames use the 10-bit counterpart of the source
                ' format. A separate frame in the source format is created for the caller to fill,
                ' sized with the format's own stride.
                If (m_PF = _BMDPixelFormat.bmdFormat8BitYUV) Then
                    m_PF = _BMDPixelFormat.bmdFormat10BitYUV
                Else
                    m_PF = _BMDPixelFormat.bmdFormat10BitYUVA
                End If
                ' Any converter from an earlier start is released before a new one is made.
                _ClearConverter()
                m_Converter = New CDeckLinkVideoConversion()
                m_Output.CreateVideoFrame( _
                              m_VideoBuffer.VideoFormat.Dimensions.Width, _
                              m_VideoBuffer.VideoFormat.Dimensions.Height, _
                              m_VideoBuffer.VideoFormat.Stride, _
                              m_SourcePF, _
                              _BMDFrameFlags.bmdFrameFlagDefault, _
                              m_ConverterFrame)
            End If

            If m_Channel.SupportsAlphaChannel Then
                'try to derive the key from the source channel
                Try
                    Dim keyer As IDeckLinkKeyer = m_Decklink
                    ' The keyer is enabled at full level only when the source is BGRA and the
                    ' alpha flag is set; otherwise it is explicitly disabled.
                    If (m_SourcePF = _BMDPixelFormat.bmdFormat8BitBGRA) And (ch.m_Flags = (ch.m_Flags Or DecklinkOptionFlags.DecklinkAlphaChannel)) Then
                        keyer.Enable(1)
                        keyer.SetLevel(255)
                    Else
                        keyer.Disable()
                    End If
                Catch ex As Exception
                    Throw New DecklinkException("Unable to configure keyer: " & ex.ToString)
                End Try
            End If
            Try
                m_Output.EnableVideoOutput(m_DM, _BMDVideoOutputFlags.bmdVideoOutputFlagDefault)
            Catch ex As Exception
                Throw New DecklinkException("Selected Video Format is not supported by this device: " & m_DM.ToString & vbCrLf & ex.Message)
            End Try
            ' Scheduled mode registers both callbacks and fills the frame pool before enabling
            ' timestamped audio, since SendEnd schedules audio at the same times as video.
            If Not m_LowLatencyOutput Then
                m_Output.SetScheduledFrameCompletionCallback(Me)
                m_Output.SetAudioCallback(Me)

                _CreateFrames()
                m_Output.EnableAudioOutput(_BMDAudioSampleRate.bmdAudioSampleRate48kHz, _BMDAudioSampleType.bmdAudioSampleType16bitInteger, m_Channel.GetAudioFormat.Channels, _BMDAudioOutputStreamType.bmdAudioOutputStreamTimestamped)

            Else
                ' Low-latency mode writes audio continuously, resets the sync state used by
                ' SendEnd and _WaitForFrame, and blocks until the hardware clock is seen to
                ' advance.
                m_Output.EnableAudioOutput(_BMDAudioSampleRate.bmdAudioSampleRate48kHz, _BMDAudioSampleType.bmdAudioSampleType16bitInteger, m_Channel.GetAudioFormat.Channels, _BMDAudioOutputStreamType.bmdAudioOutputStreamContinuous)

                m_SkipAudio = False
                m_LastFrameStart = -1
                _WaitForClock()
            End If
        End If
        MyBase.StartStream()
    End Sub

    ''' <summary>
    ''' Input stops streams before disabling audio and video. In scheduled output, playback is
    ''' stopped, the timeline reset to 0 and m_OutputStarted cleared, so the next SendEnd starts
    ''' playback afresh.
    ''' </summary>
    Public Overrides Sub StopStream()
        If m_Type = AVChannelType.Input Then
            m_Input.StopStreams()
            m_Input.DisableAudioInput()
            m_Input.DisableVideoInput()
        Else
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
    ''' Releases every pooled frame through m_VideoOutList, which also covers frames still out on
    ''' the device, then empties both collections.
    ''' </summary>
    Private Sub _ClearFrames()
        If m_VideoOutList IsNot Nothing Then
            Dim f As IDeckLinkMutableVideoFrame
            For Each f In m_VideoOutList
                Marshal.ReleaseComObject(f)
            Next
            m_VideoOutList.Clear()
        End If
        If m_VideoOutQueue IsNot Nothing Then
            m_VideoOutQueue.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Takes at most one video frame and one audio packet, each only if its queue has one, so a
    ''' call can yield either without the other.
    ''' </summary>
    Private Sub _ReadNext()
        SyncLock m_VideoQueue
            If m_VideoQueue.Count > 0 Then
                m_InputFrame = m_VideoQueue.Dequeue()
            End If
        End SyncLock
        SyncLock m_AudioQueue
            If m_AudioQueue.Count > 0 Then
                m_Packet = m_AudioQueue.Dequeue()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Releases the COM objects kept from the previous Receive; once they are released, the video
    ''' memory pointer handed out from them must no longer be used.
    ''' </summary>
    Private Sub _ClearInputs()
        If m_Packet IsNot Nothing Then
            Marshal.ReleaseComObject(m_Packet)
            m_Packet = Nothing
        End If
        If m_InputFrame IsNot Nothing Then
            Marshal.ReleaseComObject(m_InputFrame)
            m_InputFrame = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Releases the last frame and packet, then takes new ones; if both queues are empty, it waits
    ''' up to 200 ms for the callback's signal and tries once more. Video is exposed in place and
    ''' audio is copied. When nothing arrives, video and audio keep the values passed in.
    ''' </summary>
    Public Overrides Sub Receive(ByRef video As AVBuffer, ByRef audio As AVBuffer)

        _ClearInputs()

        _ReadNext()
        If m_Packet Is Nothing AndAlso m_InputFrame Is Nothing Then
            If m_DataArrived.WaitOne(200) Then
                _ReadNext()
            End If
        End If
        If m_InputFrame IsNot Nothing Then
            ' GetBytes writes the frame's own memory address into the buffer, so the caller reads
            ' device memory directly; the zero check skips a frame that gave no pointer.
            m_VideoBuffer.MemoryPtr = IntPtr.Zero
            m_InputFrame.GetBytes(m_VideoBuffer.MemoryPtr)
            If m_VideoBuffer.MemoryPtr <> IntPtr.Zero Then
                ' The timestamp is requested with a timescale of 10,000,000, i.e. in 100 ns units.
                m_InputFrame.GetStreamTime(m_VideoBuffer.Timestamp, 0, 10000000)
                ' Valid size uses the configured row stride, e.g. a stride of 3840 bytes over 1080
                ' rows gives 4,147,200 bytes.
                m_VideoBuffer.ValidMemorySize = m_VideoBuffer.VideoFormat.Stride * m_VideoBuffer.VideoFormat.Dimensions.Height
                video = m_VideoBuffer
            End If
        End If

        ' Audio is copied into the stream's own block because the packet is released on the next
        ' call; its size is sample frames × channels × 2, e.g. 1920 × 2 × 2 = 7680 bytes.
        If m_Packet IsNot Nothing Then
            Dim ptr As IntPtr = IntPtr.Zero
            m_Packet.GetBytes(ptr)
            If ptr <> IntPtr.Zero Then
                m_Packet.GetPacketTime(m_AudioBuffer.Timestamp, 10000000)
                m_AudioBuffer.Samples = m_Packet.GetSampleFrameCount()
                m_AudioBuffer.ValidMemorySize = m_AudioBuffer.Samples * m_AudioBuffer.AudioFormat.Channels * 2
                Kernel32.CopyMemory(m_AudioBuffer.MemoryPtr, ptr, CUInt(m_AudioBuffer.ValidMemorySize))
                audio = m_AudioBuffer
            End If
        End If

    End Sub

    ''' <summary>
    ''' Low-latency mode creates a fresh frame per call, which SendEnd releases again; scheduled
    ''' mode takes one from the pool filled by _CreateFrames.
    ''' </summary>
    Private Function _GetFrame() As IDeckLinkMutableVideoFrame
        Dim f As IDeckLinkMutableVideoFrame = Nothing
        If m_LowLatencyOutput Then
            f = _CreateFrame()
        Else
            SyncLock m_VideoOutQueue
                f = m_VideoOutQueue.Dequeue()
            End SyncLock
        End If
        Return f
    End Function
    ''' <summary>
    ''' Puts an unscheduled frame back in the pool so it can be reused.
    ''' </summary>
    Private Sub _ReturnFrame(ByVal f As IDeckLinkMutableVideoFrame)
        SyncLock m_VideoOutQueue
            m_VideoOutQueue.Enqueue(f)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Hands the caller memory to draw the next frame into, plus the number of audio samples to
    ''' supply. With conversion, the caller writes the source-format frame and m_Frame is filled
    ''' only in SendEnd. The frame index used for the audio cadence is read before m_Frames is
    ''' incremented.
    ''' </summary>
    Public Overrides Sub SendBegin(ByRef video As AVBuffer, ByRef audio As AVBuffer)

        ' A frame left over from a SendBegin without a matching SendEnd is reused rather than
        ' replaced.
        If m_Frame Is Nothing Then
            m_Frame = _GetFrame()
        End If
        If m_ConverterFrame IsNot Nothing Then
            m_ConverterFrame.GetBytes(m_VideoBuffer.MemoryPtr)
        Else
            m_Frame.GetBytes(m_VideoBuffer.MemoryPtr)
        End If
        m_VideoBuffer.ValidMemorySize = m_VideoBuffer.VideoFormat.Stride * m_VideoBuffer.VideoFormat.Dimensions.Height
        m_Samples = _GetNextSampleSize()
        If m_Samples < 0 Then
            m_Samples = 0
        End If
        m_AudioBuffer.Samples = m_Samples
        m_AudioBuffer.ValidMemorySize = m_AudioBuffer.Samples * m_AudioBuffer.AudioFormat.Channels * 2
        video = m_VideoBuffer
        audio = m_AudioBuffer
        m_Frames += 1
    End Sub

    ''' <summary>
    ''' 10-bit formats ignore the configured stride and compute a packed row size. For 10-bit YUV,
    ''' 1920 wide gives (1920+47)\48 = 40 groups × 128 = 5120 bytes; for 10-bit YUVA, it gives
    ''' (1920+63)\64 = 30 × 256 = 7680 bytes.
    ''' </summary>
    Private Function _CreateFrame() As IDeckLinkMutableVideoFrame
        Dim f As IDeckLinkMutableVideoFrame = Nothing
        Dim stride As Integer = m_VideoBuffer.VideoFormat.Stride
        If (m_PF = _BMDPixelFormat.bmdFormat10BitYUV) Then
            stride = (m_VideoBuffer.VideoFormat.Dimensions.Width + 47) \ 48 * 128
        ElseIf (m_PF = _BMDPixelFormat.bmdFormat10BitYUVA) Then
            stride = (m_VideoBuffer.VideoFormat.Dimensions.Width + 63) \ 64 * 256
        End If
        m_Output.CreateVideoFrame( _
                          m_VideoBuffer.VideoFormat.Dimensions.Width, _
                          m_VideoBuffer.VideoFormat.Dimensions.Height, _
                          stride, _
                          m_PF, _
                          _BMDFrameFlags.bmdFrameFlagDefault, _
                          f)
        Return f
    End Function

    ''' <summary>
    ''' Fills the pool only when the queue is empty, so a restart with frames already queued adds
    ''' none; each frame is also recorded in m_VideoOutList for later release.
    ''' </summary>
    Private Sub _CreateFrames()
        If m_VideoOutQueue.Count = 0 Then
            For i As Integer = 1 To OUTPUT_BUFFER_FRAMES
                Dim f As IDeckLinkMutableVideoFrame = _CreateFrame()
                m_VideoOutQueue.Enqueue(f)
                m_VideoOutList.Add(f)
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Returns 48 kHz sample counts per frame. For fractional rates a five-frame cadence keeps the
    ''' total exact: 29.97 gives 1602, 1601, 1602, 1601, 1602 = 8008 per 5 frames, and 59.94 gives
    ''' 800 then four of 801 = 4004. Unlisted rates such as 100 or 120 give 0, so no audio is sent.
    ''' </summary>
    Private Function _GetNextSampleSize() As Integer

        Dim off As Integer = m_Frames Mod 5
        Dim s As Integer = 0
        Select Case m_VideoBuffer.VideoFormat.FrameRate
            Case 60.0F
                s = 800
            Case 59.94F
                Select Case off
                    Case 0
                        s = 800
                    Case Else
                        s = 801
                End Select
            Case 50
                ' Converting to Integer rounds this to 960.
                s = 40 * 24 + 0.00001
            Case 30
                s = 1600
            Case 29.97F
                Select Case off
                    Case 0, 2, 4
                        s = 1602
                    Case 1, 3
                        s = 1601
                End Select
            Case 25
                s = 1920
            Case 24
                s = 2000
            Case 23.98F
                s = 2002
            Case Else
                s = 0
        End Select
        Return s
    End Function

    ''' <summary>
    ''' Converts if needed, then outputs m_Frame in one of two ways and always clears it. Low
    ''' latency waits for the next hardware frame boundary, displays synchronously and writes audio.
    ''' Scheduled mode places the frame and its audio at m_NextTime.
    ''' </summary>
    Public Overrides Sub SendEnd()
        If m_ConverterFrame IsNot Nothing Then
            m_Converter.ConvertFrame(m_ConverterFrame, m_Frame)
        End If
        If m_Frame IsNot Nothing Then
            Try
                If m_LowLatencyOutput Then
                    If _WaitForFrame() Then
                        m_Output.DisplayVideoFrameSync(m_Frame)
                        ' If the device accepted fewer samples than offered, the next frame's
                        ' audio is skipped once, and writing resumes after that skip.
                        If m_SkipAudio = False Then
                            Dim ret As UInt32 = 0
                            m_Output.WriteAudioSamplesSync(m_AudioBuffer.MemoryPtr, CType(m_AudioBuffer.Samples, UInt32), ret)
                            If ret < m_AudioBuffer.Samples Then
                                m_SkipAudio = True
                            End If
                        Else
                            m_SkipAudio = False
                        End If
                        Exit Sub
                    End If
                Else
                    ' A frame is scheduled only if the pool still holds at least one free frame;
                    ' otherwise it goes back to the pool unsent and this picture is dropped.
                    Dim cnt As Integer = 0
                    SyncLock m_VideoOutQueue
                        cnt = m_VideoOutQueue.Count
                    End SyncLock
                    If cnt > 0 Then
                        Dim clock As Long = 0
                        If m_OutputStarted Then
                            m_Output.GetScheduledStreamTime(m_TimeScale, clock, 0)
                            Dim Drop As Integer = 0
                            ' Moves the schedule point past the device's current time plus one
                            ' frame, so no frame lands in the past: duration 1000, clock 5000 and
                            ' m_NextTime 4000 advance to 7000. Drop counts the skipped slots.
                            Do While m_NextTime <= clock + m_Duration
                                m_NextTime += m_Duration
                                Drop += 1
                            Loop
                        Else
                            ' The first frame starts playback at the current m_NextTime, which is
                            ' 0 after StopStream, at normal speed.
                            m_Output.StartScheduledPlayback(m_NextTime, m_TimeScale, 1)
                            m_OutputStarted = True
                        End If
                        Dim samples_sched As UInt32 = 0
                        m_Output.ScheduleVideoFrame(m_Frame, m_NextTime, m_Duration, m_TimeScale)
                        ' Audio shares the video frame's start time and timescale, so both sit at
                        ' the same point on the device timeline.
                        m_Output.ScheduleAudioSamples(m_AudioBuffer.MemoryPtr, CUInt(m_AudioBuffer.Samples), m_NextTime, m_TimeScale, samples_sched)

                        m_NextTime += m_Duration
                    Else
                        _ReturnFrame(m_Frame)
                    End If

                End If
            Finally
                ' Low-latency frames are released even when the wait timed out and nothing was
                ' shown. Scheduled frames return instead through ScheduledFrameCompleted or
                ' _ReturnFrame.
                If m_LowLatencyOutput Then
                    Marshal.ReleaseComObject(m_Frame)
                End If
                m_Frame = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Start of the frame period last used for output, in milliseconds of the hardware clock; -1
    ''' means none yet.
    ''' </summary>
    Private m_LastFrameStart As Long = -1
    ''' <summary>
    ''' Set when the device took fewer audio samples than offered.
    ''' </summary>
    Private m_SkipAudio As Boolean = False

    ''' <summary>
    ''' Reads the hardware clock with timescale 1000 (milliseconds) and takes the current frame
    ''' start as hardware time minus time into the frame. If that start is within 1 ms of the last
    ''' one, it polls every 2 ms until the start moves more than 4 ms past it. It gives up with
    ''' False after about two frame periods, e.g. 80 ms at 25 fps. The first call records the
    ''' current start, so it also waits for the next boundary.
    ''' </summary>
    Private Function _WaitForFrame() As Boolean

        Dim timeoutmilliseconds As Long = 1000
        Dim hardwaretime As Long = 0
        Dim timeinframe As Long = 0
        Dim ticksperframe As Long = 0
        m_Output.GetHardwareReferenceClock(timeoutmilliseconds, hardwaretime, timeinframe, ticksperframe)
        Dim CurrentFrameStart As Long = hardwaretime - timeinframe
        If m_LastFrameStart = -1 Then
            m_LastFrameStart = CurrentFrameStart
        End If
        Dim DeltaFrames As Long = CurrentFrameStart - m_LastFrameStart
        If DeltaFrames <= 1 Then
            Dim timeout As Integer = CInt(ticksperframe * 2)
            Do While CurrentFrameStart <= m_LastFrameStart + 4
                Sleep(CInt(2))
                timeout -= 2
                If timeout < 0 Then
                    Return False
                End If
                m_Output.GetHardwareReferenceClock(timeoutmilliseconds, hardwaretime, timeinframe, ticksperframe)
                CurrentFrameStart = hardwaretime - timeinframe
            Loop
        ElseIf DeltaFrames > ticksperframe + 4 Then
            'Perhaps need to skip a frame
            Debug.Print("Skip Frame Requested")
        End If
        m_LastFrameStart = CurrentFrameStart

        Return True

    End Function

    ''' <summary>
    ''' Polls the hardware clock every 2 ms until it moves past its first reading, and throws if
    ''' that has not happened after about 500 ms (250 polls).
    ''' </summary>
    Private Sub _WaitForClock()
        Dim last As Long = GetHardwareClock()
        Dim cur As Long = last
        Dim timeout As Integer = 500
        Do While cur <= last
            Sleep(CInt(2))
            timeout -= 2
            If timeout < 0 Then
                Throw New DecklinkException("Timed out waiting for Decklink Clock")
            End If
            cur = GetHardwareClock()
        Loop
    End Sub

    ''' <summary>
    ''' Returns hardware time with a timescale of 10,000,000, i.e. in 100 ns units.
    ''' </summary>
    Public Overrides Function GetHardwareClock() As Long
        Dim timeoutmilliseconds As Long = 10000000
        Dim hardwaretime As Long = 0
        Dim timeinframe As Long = 0
        Dim ticksperframe As Long = 0
        m_Output.GetHardwareReferenceClock(timeoutmilliseconds, hardwaretime, timeinframe, ticksperframe)
        Return hardwaretime
    End Function

    ''' <summary>
    ''' Cleans up only if the stream was configured for input or output. StopStream failures are
    ''' ignored so the remaining resources are still freed, and queued input frames and packets are
    ''' released under their locks before the queues are dropped.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_Output IsNot Nothing Or m_Input IsNot Nothing Then
            Try
                StopStream()
            Catch ex As Exception
            End Try
            If m_DataArrived IsNot Nothing Then
                m_DataArrived.Close()
                m_DataArrived = Nothing
            End If
            If m_AudioBuffer IsNot Nothing Then
                Marshal.FreeCoTaskMem(m_AudioBuffer.MemoryPtr)
                m_AudioBuffer = Nothing
            End If
            If m_VideoQueue IsNot Nothing Then
                SyncLock m_VideoQueue
                    Do While m_VideoQueue.Count > 0
                        Marshal.ReleaseComObject(m_VideoQueue.Dequeue)
                    Loop
                End SyncLock
                m_VideoQueue = Nothing
            End If
            If m_AudioQueue IsNot Nothing Then
                SyncLock m_AudioQueue
                    Do While m_AudioQueue.Count > 0
                        Marshal.ReleaseComObject(m_AudioQueue.Dequeue)
                    Loop
                End SyncLock
                m_AudioQueue = Nothing
            End If
            m_Output = Nothing
            m_Input = Nothing
            _ClearFrames()
            _ClearInputs()
            _ClearConverter()
        End If
        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' Releases the converter and its source-format frame, doing nothing for whichever one is
    ''' Nothing.
    ''' </summary>
    Private Sub _ClearConverter()
        If m_Converter IsNot Nothing Then
            Marshal.ReleaseComObject(m_Converter)
            m_Converter = Nothing
        End If
        If m_ConverterFrame IsNot Nothing Then
            Marshal.ReleaseComObject(m_ConverterFrame)
            m_ConverterFrame = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sets the colour space from the detected flags (RGB 4:4:4 or YCbCr 4:2:2, else unchanged). It
    ''' reports a new format only when mode or colour space changed and the mode round-trips through
    ''' _GetAVFormat and _GetDisplayMode, so unmappable modes are ignored. Errors are swallowed, the
    ''' display mode object is always released, and 0 is returned.
    ''' </summary>
    Public Function VideoInputFormatChanged(ByVal notificationEvents As _BMDVideoInputFormatChangedEvents, ByVal newDisplayMode As IDeckLinkDisplayMode, ByVal detectedSignalFlags As _BMDDetectedVideoInputFormatFlags) As Integer Implements IDeckLinkInputCallback.VideoInputFormatChanged
        Try
            Dim cs As AVColorSpace = m_VideoBuffer.VideoFormat.ColorSpace
            If (detectedSignalFlags And _BMDDetectedVideoInputFormatFlags.bmdDetectedVideoInputRGB444) = _BMDDetectedVideoInputFormatFlags.bmdDetectedVideoInputRGB444 Then
                cs = AVColorSpace.RGB
            ElseIf (detectedSignalFlags And _BMDDetectedVideoInputFormatFlags.bmdDetectedVideoInputYCbCr422) = _BMDDetectedVideoInputFormatFlags.bmdDetectedVideoInputYCbCr422 Then
                cs = AVColorSpace.Video
            End If


            Dim newMode As _BMDDisplayMode
            newMode = newDisplayMode.GetDisplayMode
            If newMode <> m_DM Or cs <> m_VideoBuffer.VideoFormat.ColorSpace Then
                Dim v As AVVideoFormat = _GetAVFormat(newMode, cs)
                Dim test As _BMDDisplayMode = _GetDisplayMode(v)
                If test = newMode AndAlso newMode <> _BMDDisplayMode.bmdModeUnknown Then
                    Dim c As DecklinkChannel = m_Channel
                    c.SetFormatChanged(v)
                End If
            End If
        Catch ex As Exception
        Finally
            Marshal.ReleaseComObject(newDisplayMode)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Runs on the driver's thread. Frames whose flags equal bmdFrameHasNoInputSource exactly are
    ''' released at once; others are queued for Receive with any audio packet. The event is set even
    ''' when nothing was queued, and the result is 0, or 1 if an exception occurred.
    ''' </summary>
    Public Function VideoInputFrameArrived(ByVal videoFrame As IDeckLinkVideoInputFrame, ByVal audioPacket As IDeckLinkAudioInputPacket) As Integer Implements IDeckLinkInputCallback.VideoInputFrameArrived
        Try
            If videoFrame IsNot Nothing Then
                If videoFrame.GetFlags = _BMDFrameFlags.bmdFrameHasNoInputSource Then
                    Marshal.ReleaseComObject(videoFrame)
                Else
                    SyncLock m_VideoQueue
                        m_VideoQueue.Enqueue(videoFrame)
                    End SyncLock
                End If
            End If
            If audioPacket IsNot Nothing Then
                SyncLock m_AudioQueue
                    m_AudioQueue.Enqueue(audioPacket)
                End SyncLock
            End If
            m_DataArrived.Set()
            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Called by the driver when a scheduled frame is done, whatever its result; the frame goes
    ''' back into the pool for _GetFrame.
    ''' </summary>
    Public Sub ScheduledFrameCompleted(ByVal completedFrame As IDeckLinkVideoFrame, ByVal result As _BMDOutputFrameCompletionResult) Implements IDeckLinkVideoOutputCallback.ScheduledFrameCompleted
        SyncLock m_VideoOutQueue
            m_VideoOutQueue.Enqueue(completedFrame)
        End SyncLock
    End Sub

    Public Sub ScheduledPlaybackHasStopped() Implements IDeckLinkVideoOutputCallback.ScheduledPlaybackHasStopped
    End Sub

    ''' <summary>
    ''' Only counts calls; no samples are written here, since SendEnd schedules audio alongside each
    ''' frame.
    ''' </summary>
    Public Sub RenderAudioSamples(ByVal preroll As Integer) Implements IDeckLinkAudioOutputCallback.RenderAudioSamples
        m_TotalRenderAudio += 1
    End Sub

End Class
