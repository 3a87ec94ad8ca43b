' Base class for a media connection that turns incoming video frames and audio packets into
' decoded events and keeps per-second send and receive statistics. Subclasses call OnInitialize to
' create the Opus decoder, the RTP-to-NTP converters and two jitter buffers, then feed packets
' through QueueFrame and QueueSamples. The buffers release packets through FrameReady handlers,
' which decode audio, raise FrameArrived or SamplesArrived and update counters through
' SamplesDecoded. Video is held back until a key frame arrives, and SendPLIIfNeeded asks the peer
' for one while it waits. A one-second timer turns running totals into per-second rates, and
' sender reports passed to OnReceiveSR keep the timestamp converters aligned.
Imports System
Imports System.Collections.Generic
Imports System.Threading
Imports System.Drawing

Public MustInherit Class WebRTCInstance
    Inherits WebRTCBase

    Public Event OfferAnswerCreated(sender As Object, e As WebRTCInstanceEventArgs)
    Public Event CandidateCreated(sender As Object, e As WebRTCInstanceEventArgs)
    Public Event LinkUp(sender As Object, e As WebRTCInstanceEventArgs)
    Public Event LinkDown(sender As Object, e As WebRTCInstanceEventArgs)
    Public Event UnhandledException(sender As Object, e As WebRTCInstanceExceptionArgs)
    Public Event ProcessRTCP(sender As Object, e As WebRTCProcessRTCPEventArgs)

    Public Event FrameArrived(sender As Object, e As WebRTCFrameArrivedEventArgs)
    Public Event SamplesArrived(sender As Object, e As WebRTCSamplesArrivedEventArgs)
    Public Event CodecChanged(sender As Object, e As EventArgs)

    Protected m_ServerMode As Boolean

    Protected m_VideoReceiveStatistics As New WebRTCStatistics
    Protected m_VideoSendStatistics As New WebRTCStatistics
    Protected m_AudioReceiveStatistics As New WebRTCStatistics
    Protected m_AudioSendStatistics As New WebRTCStatistics

    ''' <summary>
    ''' Starts at construction, firing after one second and then every second, so OnTick can run
    ''' before OnInitialize; OnTick only touches the statistics objects, which exist from their
    ''' initializers.
    ''' </summary>
    Private m_Timer As Timer = New Timer(AddressOf OnTimer, Nothing, 1000, 1000)
    Private m_TimerSync As Object = New Object()

    Public Const VIDEO_CLOCK_RATE As Integer = 90000
    Public Const AUDIO_SAMPLE_RATE As Integer = 48000
    Public Const AUDIO_CHANNELS As Integer = 2

    Private m_VideoRTP As RTPToNTP
    Private m_AudioRTP As RTPToNTP
    Private m_Clock As JitterClock
    Private WithEvents m_VideoBuffer As JitterBuffer
    Private WithEvents m_AudioBuffer As JitterBuffer
    ''' <summary>
    ''' True until a key frame passes CheckKeyFrame; while it is set, IsDecodableFrame drops every
    ''' non-key video frame.
    ''' </summary>
    Private m_NeedKeyFrame As Boolean = True
    ''' <summary>
    ''' Counts SendPLIIfNeeded calls in the current cycle; zero means the next call sends a request.
    ''' </summary>
    Private m_PLICount As Integer = 0
    Private Const PLI_INTERVAL As Integer = 8

    Private m_AudioCodec As OpusCodec
    Private m_LastAudioTimestamp As Long = 0

    ''' <summary>
    ''' Both converters get the same base tick value so that audio and video map onto one time line.
    ''' The old buffers are disposed before new ones are assigned, and assigning a WithEvents field
    ''' moves the FrameReady handlers to the new buffers. Resetting the key-frame and PLI state
    ''' makes the new video buffer wait for a key frame again.
    ''' </summary>
    Private Sub InitializeTiming()
        Dim n As DateTime = DateTime.UtcNow
        Dim t As Int64 = n.AddDays(-7).Ticks
        m_VideoRTP = New RTPToNTP(VIDEO_CLOCK_RATE, t)
        m_AudioRTP = New RTPToNTP(AUDIO_SAMPLE_RATE, t)
        m_Clock = New JitterClock(m_LowLatency)
        DisposeBuffers()
        m_VideoBuffer = New JitterBuffer(m_Clock, "V")
        m_AudioBuffer = New JitterBuffer(m_Clock, "A")
        m_NeedKeyFrame = True
        m_PLICount = 0
        m_LastAudioTimestamp = 0
    End Sub

    Private Sub InitializeCodecs()
        ' Disposing first means a repeated OnInitialize replaces the decoder instead of keeping
        ' two.
        DisposeCodecs()
        m_AudioCodec = New OpusCodec(AUDIO_SAMPLE_RATE, AUDIO_CHANNELS, 20)
        m_AudioCodec.CreateDecoder()
    End Sub

    Private Sub DisposeCodecs()
        If Not (m_AudioCodec Is Nothing) Then
            m_AudioCodec.Dispose()
            m_AudioCodec = Nothing
        End If
    End Sub

    Private Sub DisposeBuffers()
        If Not m_VideoBuffer Is Nothing Then
            m_VideoBuffer.Dispose()
            m_VideoBuffer = Nothing
        End If

        If Not m_AudioBuffer Is Nothing Then
            m_AudioBuffer.Dispose()
            m_AudioBuffer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Puts the receiver back into waiting for a key frame. SendPLIIfNeeded then starts requesting
    ''' one, and QueueFrame drops non-key frames until it arrives.
    ''' </summary>
    Public Sub DoNeedKeyFrame()
        If m_NeedKeyFrame Then
            Exit Sub
        End If

        m_NeedKeyFrame = True
    End Sub

    ''' <summary>
    ''' Counts every key frame. The first one after a wait clears the flag and resets the PLI
    ''' counter, so the next wait sends its request on the first call.
    ''' </summary>
    Private Sub CheckKeyFrame(d As WebRTCData)
        If Not IsKeyFrame(d) Then
            Exit Sub
        End If

        m_VideoReceiveStatistics.KeyFrames += 1

        If Not m_NeedKeyFrame Then
            Exit Sub
        End If

        m_NeedKeyFrame = False
        m_PLICount = 0
    End Sub

    ''' <summary>
    ''' While a key frame is awaited, a request goes out on the first call of each cycle of
    ''' PLI_INTERVAL calls. The counter runs from 0 to 7 and wraps to 0 at 8, so calls 1, 9, 17 and
    ''' so on send. Once a key frame has cleared the flag, the method does nothing.
    ''' </summary>
    Public Sub SendPLIIfNeeded()
        If Not m_NeedKeyFrame Then
            Exit Sub
        End If

        If m_PLICount = 0 Then
            SendPLI()
        End If

        m_PLICount += 1

        If m_PLICount >= PLI_INTERVAL Then
            m_PLICount = 0
        End If
    End Sub

    ''' <summary>
    ''' Codec names other than VP8 and H264 never count as key frames, so with such a name the
    ''' receiver keeps waiting and drops all video.
    ''' </summary>
    Protected Function IsKeyFrame(d As WebRTCData) As Boolean
        Select Case m_CodecName
            Case "VP8"
                Return VP8Codec.IsKeyFrame(d)
            Case "H264"
                Return OpenH264Codec.IsKeyFrame(d)
        End Select

        Return False
    End Function

    Protected Overridable Sub SendPLI()
    End Sub

    ''' <summary>
    ''' A frame with no data is never decodable; otherwise only key frames pass while one is
    ''' awaited.
    ''' </summary>
    Private Function IsDecodableFrame(d As WebRTCData) As Boolean
        If d.Data Is Nothing Then
            Return False
        End If

        If NeedKeyFrame Then
            Return IsKeyFrame(d)
        End If

        Return True
    End Function

    Protected ReadOnly Property NeedKeyFrame As Boolean
        Get
            Return m_NeedKeyFrame
        End Get
    End Property

    ''' <summary>
    ''' TryEnter skips a tick that fires while the previous tick, or DisposeInternal, holds the
    ''' lock, instead of queueing behind it. Exceptions from OnTick are caught so none escapes onto
    ''' the timer's thread.
    ''' </summary>
    Private Sub OnTimer(ByVal state As Object)
        If Not Monitor.TryEnter(m_TimerSync) Then
            Exit Sub
        End If

        Try
            OnTick()
        Catch ex As Exception
        Finally
            Monitor.Exit(m_TimerSync)
        End Try
    End Sub

    ''' <summary>
    ''' The timer is disposed inside the lock, so this waits for a running tick to finish before the
    ''' buffers and the decoder are released.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If Not m_Timer Is Nothing Then
            SyncLock m_TimerSync
                m_Timer.Dispose()
            End SyncLock

            m_Timer = Nothing
        End If

        MyBase.DisposeInternal()
        DisposeBuffers()
        DisposeCodecs()
    End Sub

    Public Overridable Sub Connect()
    End Sub

    Protected Overridable Sub OnTick()
        UpdateStats(m_VideoReceiveStatistics)
        UpdateStats(m_AudioReceiveStatistics)
        UpdateStats(m_VideoSendStatistics)
        UpdateStats(m_AudioSendStatistics)
    End Sub

    ''' <summary>
    ''' Runs once per second from OnTick, so each difference between a running total and the value
    ''' saved at the last tick is a per-second rate. For example, Bytes 50000 with LastBytes 30000
    ''' gives BytesPerSecond 20000, and LastBytes becomes 50000.
    ''' </summary>
    Private Sub UpdateStats(ByRef s As WebRTCStatistics)
        s.BytesPerSecond = s.Bytes - s.LastBytes
        s.LastBytes = s.Bytes
        s.PacketsPerSecond = s.Packets - s.LastPackets
        s.LastPackets = s.Packets
        s.PacketsLostPerSecond = s.PacketsLost - s.LastPacketsLost
        s.LastPacketsLost = s.PacketsLost

        s.FramesSamplesPerSecond = s.FramesSamples - s.LastFramesSamples
        s.LastFramesSamples = s.FramesSamples
    End Sub

    Public Overridable Sub SendFrame(encodedData As WebRTCData, sz As Size)
    End Sub

    Public Overridable Sub SendFrame(data As WebRTCData)
    End Sub

    ''' <summary>
    ''' Requires OnInitialize to have created the converter and the buffer. A non-positive converted
    ''' timestamp drops the frame before any key-frame state changes. The decodability check runs
    ''' before CheckKeyFrame, so the key frame that ends a wait is both accepted and clears the
    ''' flag. The RTP timestamp is then replaced by the converted one for the jitter buffer.
    ''' </summary>
    Public Sub QueueFrame(d As WebRTCData)
        Dim ts As Long = m_VideoRTP.GetTimestamp(d.Timestamp)

        If ts <= 0 Then
            Exit Sub
        End If

        If Not IsDecodableFrame(d) Then
            Exit Sub
        End If

        CheckKeyFrame(d)
        d.Timestamp = ts
        m_VideoBuffer.Write(d)
    End Sub

    Public Sub QueueSamples(d As WebRTCData)
        ' A missing packet gets a timestamp 48000 / 50 = 960 past the previous one.
        If d.Data Is Nothing Then
            d.Timestamp = CLng(m_LastAudioTimestamp + 48000 / 50)
        End If

        ' Keeps the unconverted RTP value, so a run of missing packets advances by 960 each; if
        ' the very first packet is missing it gets 960.
        m_LastAudioTimestamp = d.Timestamp

        Dim ts As Long = m_AudioRTP.GetTimestamp(d.Timestamp)

        If ts <= 0 Then
            Exit Sub
        End If

        d.Timestamp = ts
        ' Missing packets are written too, so their slot still reaches the decoder and the
        ' statistics.
        m_AudioBuffer.Write(d)
    End Sub

    ''' <summary>
    ''' Decodes every released packet, including ones with no data, and reports the PCM with the
    ''' converted timestamp. Sample counts are pcm.Length divided by 4, so 3840 gives 960. Output
    ''' from a missing packet is counted as lost, and a decode that returns nothing counts 960 lost
    ''' samples.
    ''' </summary>
    Private Sub m_AudioBuffer_FrameReady(sender As Object, e As JitterBufferEventArgs) Handles m_AudioBuffer.FrameReady
        m_AudioReceiveStatistics.Latency = m_AudioBuffer.Latency

        Dim pcm As PCMBuffer = m_AudioCodec.Decode(e.Data.Data)

        If Not (pcm Is Nothing) Then
            Dim w As New WebRTCSamplesArrivedEventArgs
            w.ClockRate = AUDIO_SAMPLE_RATE
            w.Channels = AUDIO_CHANNELS
            w.Samples = pcm.Data
            w.SamplesLength = pcm.Length
            w.Timestamp = e.Data.Timestamp
            OnSamplesArrived(w)

            If e.Data.Data Is Nothing Then
                SamplesDecoded(CInt(pcm.Length / (4)), AUDIO_SAMPLE_RATE, 0, True, False)
            Else
                SamplesDecoded(CInt(pcm.Length / (4)), AUDIO_SAMPLE_RATE, 0, False, False)
            End If
        Else
            SamplesDecoded(960, 0, 0, True, False)
        End If
    End Sub

    ''' <summary>
    ''' Copies the frame into new event args and raises FrameArrived. A handler that sets
    ''' KeyFrameNeeded makes this frame count as lost and starts a key-frame wait. Width and Height
    ''' are whatever the handler left in the args.
    ''' </summary>
    Private Sub m_VideoBuffer_FrameReady(sender As Object, e As JitterBufferEventArgs) Handles m_VideoBuffer.FrameReady
        m_VideoReceiveStatistics.Latency = m_VideoBuffer.Latency
        Dim d As WebRTCData = e.Data
        Dim w As New WebRTCFrameArrivedEventArgs
        w.Data.Data = d.Data
        w.Data.Index = d.Index
        w.Data.Length = d.Length
        w.Data.Timestamp = d.Timestamp
        OnFrameArrived(w)

        If w.KeyFrameNeeded = False Then
            SamplesDecoded(1, w.Width, w.Height, False, True)
            Exit Sub
        End If

        DoNeedKeyFrame()
        SamplesDecoded(1, w.Width, w.Height, True, True)
    End Sub

    Public Sub SamplesEncoded(samples As Integer, widthorsamplerate As Integer, height As Integer, video As Boolean)
        If video Then
            m_VideoSendStatistics.FramesSamples += samples
            m_VideoSendStatistics.WidthSampleRate = widthorsamplerate
            m_VideoSendStatistics.Height = height
        Else
            m_AudioSendStatistics.FramesSamples += samples
            m_AudioSendStatistics.WidthSampleRate = widthorsamplerate
            m_AudioSendStatistics.Height = height
        End If
    End Sub

    ''' <summary>
    ''' Lost or corrupt input only adds to FramesSamplesLost and leaves the last reported resolution
    ''' or sample rate unchanged; for audio, height is passed as 0.
    ''' </summary>
    Public Sub SamplesDecoded(samples As Integer, widthorsamplerate As Integer, height As Integer, corrupt As Boolean, video As Boolean)
        If video Then
            If corrupt Then
                m_VideoReceiveStatistics.FramesSamplesLost += samples
            Else
                m_VideoReceiveStatistics.FramesSamples += samples
                m_VideoReceiveStatistics.WidthSampleRate = widthorsamplerate
                m_VideoReceiveStatistics.Height = height
            End If

            Exit Sub
        End If

        If corrupt Then
            m_AudioReceiveStatistics.FramesSamplesLost += samples
        Else
            m_AudioReceiveStatistics.FramesSamples += samples
            m_AudioReceiveStatistics.WidthSampleRate = widthorsamplerate
            m_AudioReceiveStatistics.Height = height
        End If
    End Sub

    Protected Sub ConnectionEstablished(address As String, video As Boolean)
        If video Then
            m_VideoReceiveStatistics.Address = address
            Exit Sub
        End If

        m_AudioReceiveStatistics.Address = address
    End Sub

    Protected Overridable Sub OnFrameArrived(e As WebRTCFrameArrivedEventArgs)
        RaiseEvent FrameArrived(Me, e)
    End Sub

    Protected Overridable Sub OnSamplesArrived(e As WebRTCSamplesArrivedEventArgs)
        RaiseEvent SamplesArrived(Me, e)
    End Sub

    Protected Sub OnLinkUp()
        RaiseEvent LinkUp(Me, New WebRTCInstanceEventArgs)
    End Sub

    Protected Sub OnLinkDown()
        RaiseEvent LinkDown(Me, New WebRTCInstanceEventArgs)
    End Sub

    Protected Sub OnOfferAnswerCreated(w As WebRTCInstanceEventArgs)
        RaiseEvent OfferAnswerCreated(Me, w)
    End Sub

    Protected Sub OnCandidateCreated(w As WebRTCInstanceEventArgs)
        RaiseEvent CandidateCreated(Me, w)
    End Sub

    Public Overridable Sub ReceiveOfferAnswer(json As String, peerId As String)
    End Sub

    Public Overridable Sub ReceiveCandidate(json As String, peerId As String)
    End Sub

    Public Overridable Sub ReceiveEndCall()
    End Sub

    Protected Sub OnUnhancedException(ByVal e As WebRTCInstanceExceptionArgs)
        RaiseEvent UnhandledException(Me, e)
    End Sub

    ''' <summary>
    ''' Sender reports refresh the RTP-to-NTP mapping of the matching stream; other stream types are
    ''' ignored.
    ''' </summary>
    Protected Sub OnReceiveSR(r As WebRTCSREventArgs)
        If r.StreamType = WebRTCStreamType.Video Then
            m_VideoRTP.Update(r)
        ElseIf r.StreamType = WebRTCStreamType.Audio Then
            m_AudioRTP.Update(r)
        End If
    End Sub

    Protected Sub OnProcessRTCP(r As WebRTCProcessRTCPEventArgs)
        RaiseEvent ProcessRTCP(Me, r)
    End Sub

    ''' <summary>
    ''' Only stores settings. The decoder, converters and buffers are created when a subclass calls
    ''' OnInitialize.
    ''' </summary>
    Public Sub New(serverMode As Boolean, codecName As String, lowLatency As Boolean)
        m_ServerMode = serverMode
        m_CodecName = codecName
        m_LowLatency = lowLatency
    End Sub

    ''' <summary>
    ''' Codecs come first, then timing. Both must be done before QueueFrame or QueueSamples, which
    ''' use the converters and buffers.
    ''' </summary>
    Protected Sub OnInitialize()
        InitializeCodecs()
        InitializeTiming()
    End Sub

    Public ReadOnly Property ServerMode As Boolean
        Get
            Return m_ServerMode
        End Get
    End Property

    Public ReadOnly Property VideoReceiveStatistics As WebRTCStatistics
        Get
            Return m_VideoReceiveStatistics
        End Get
    End Property

    Public ReadOnly Property VideoSendStatistics As WebRTCStatistics
        Get
            Return m_VideoSendStatistics
        End Get
    End Property

    Public ReadOnly Property AudioReceiveStatistics As WebRTCStatistics
        Get
            Return m_AudioReceiveStatistics
        End Get
    End Property

    Public ReadOnly Property AudioSendStatistics As WebRTCStatistics
        Get
            Return m_AudioSendStatistics
        End Get
    End Property

    ''' <summary>
    ''' Replaces all four statistics objects and labels them. The objects created at construction
    ''' have no Codec set by this class until this runs; OnCodecChange labels only the video ones.
    ''' </summary>
    Public Sub ResetStatistics()
        m_VideoReceiveStatistics = New WebRTCStatistics
        m_VideoSendStatistics = New WebRTCStatistics
        m_AudioReceiveStatistics = New WebRTCStatistics
        m_AudioSendStatistics = New WebRTCStatistics
        m_VideoReceiveStatistics.Codec = m_CodecName
        m_VideoSendStatistics.Codec = m_CodecName
        m_AudioSendStatistics.Codec = "opus"
        m_AudioReceiveStatistics.Codec = "opus"
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws on a duplicate key, so a given name can be filled into one dictionary
    ''' only once.
    ''' </summary>
    Public Sub FillStats(name As String, l As Dictionary(Of String, WebRTCStatistics))
        l.Add("Video In " & name, m_VideoReceiveStatistics)
        l.Add("Audio In " & name, m_AudioReceiveStatistics)
        l.Add("Video Out " & name, m_VideoSendStatistics)
        l.Add("Audio Out " & name, m_AudioSendStatistics)
    End Sub

    ''' <summary>
    ''' The audio labels stay at opus; only the video statistics follow m_CodecName.
    ''' </summary>
    Protected Sub OnCodecChange()
        m_VideoReceiveStatistics.Codec = m_CodecName
        m_VideoSendStatistics.Codec = m_CodecName
        RaiseEvent CodecChanged(Me, EventArgs.Empty)
    End Sub

    Protected Const RENDER_CORRUPT_FRAMES As Boolean = False

    Public ReadOnly Property CodecName As String
        Get
            Return m_CodecName
        End Get
    End Property

    ''' <summary>
    ''' Default when no codec is given; the constructor overwrites it, and IsKeyFrame picks its
    ''' parser from it.
    ''' </summary>
    Protected m_CodecName As String = "VP8"
    Protected m_LowLatency As Boolean = False
End Class
