' Base class for a WebRTC peer that takes incoming encoded video frames and audio packets, remaps
' their timestamps through a per-stream RTPToNTP mapper, and holds them in two jitter buffers that
' share one JitterClock. When a buffer raises FrameReady, video is handed to FrameArrived
' listeners, and audio is decoded with Opus and handed to SamplesArrived listeners. A one-second
' timer turns the cumulative counters in four statistics records into per-second rates and ticks
' the shared clock. OnInitialize must run before QueueFrame or QueueSamples, because it creates
' the mappers, clock, buffers and decoder. OnReceiveSR feeds sender reports into the mappers, and
' key-frame tracking drops undecodable video and paces picture loss requests.
Imports System.Runtime.Serialization.Json
Imports System.Threading


Public MustInherit Class WebRTCInstance
    Inherits WebRTCBase

    ' -- Notes:
    ' - Video RTP clockrate = 90000
    ' - Audio RTP clockrate = 48000
    ' - .NET ticks: 10000000

    Dim m_Timer As Threading.Timer
    Dim m_TimerSync As Object

    Sub New(ByVal serverMode As Boolean, ByVal codecName As String, ByVal lowLatency As Boolean)
        ' First tick comes one second after construction, then once per second, so the counter
        ' differences in UpdateStats are per-second rates.
        m_Timer = New Threading.Timer(AddressOf OnTimer, Nothing, 1000, 1000)
        m_TimerSync = New Object

        m_ServerMode = serverMode
        m_CodecName = codecName
        m_LowLatency = lowLatency
    End Sub

    Private Sub OnTimer(state As Object)
        ' TryEnter skips a tick while the previous one is still running instead of queuing it, and
        ' DisposeInternal locks the same object.
        If Monitor.TryEnter(m_TimerSync) Then
            Try
                ' Any exception from OnTick is discarded here, so the timer keeps firing.
                OnTick()
            Catch ex As Exception
            Finally
                Monitor.Exit(m_TimerSync)
            End Try
        End If
    End Sub

    Protected Overrides Sub DisposeInternal()
        If m_Timer IsNot Nothing Then
            ' Taking the lock makes disposal wait for a running OnTick to finish before the timer
            ' is released.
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

    Public Overridable Sub Disconnect()

    End Sub

    Protected Overridable Sub OnTick()
        UpdateStats(m_VideoReceiveStatistics)
        UpdateStats(m_AudioReceiveStatistics)
        UpdateStats(m_VideoSendStatistics)
        UpdateStats(m_AudioSendStatistics)
        CheckBuffers()
    End Sub

    ''' <summary>
    ''' ByRef writes the updated Last* values back into the field that was passed. Example: Bytes
    ''' 5000 with LastBytes 3000 gives BytesPerSecond 2000, and LastBytes becomes 5000.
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

    Private Sub CheckBuffers()
        ' Reads the field into a local once, so the null check and the Tick call see the same
        ' clock. Before OnInitialize the clock is Nothing and the tick is skipped.
        Dim c As JitterClock = m_Clock
        If c IsNot Nothing Then
            c.Tick(m_VideoBuffer, m_AudioBuffer)
        End If
    End Sub

    Public Overridable Sub SendFrame(ByVal encodedData As WebRTCData, ByVal sz As System.Drawing.Size)

    End Sub

    Public Overridable Sub SendFrame(ByVal data As WebRTCData)

    End Sub

    Public Overridable Property RemoteBandwidth As Integer
        Get
            Return 0
        End Get
        Set(value As Integer)

        End Set
    End Property

    ' ---- RTCP Helpers ---- 
    Public Const VIDEO_CLOCK_RATE As Integer = 90000
    Public Const AUDIO_SAMPLE_RATE As Integer = 48000
    Public Const TICK_CLOCK_RATE As Integer = 10000000
    Public Const AUDIO_CHANNELS As Integer = 2
    Dim m_VideoRTP As RTPToNTP
    Dim m_AudioRTP As RTPToNTP
    Dim m_Clock As JitterClock

    ' ---- Buffers ----
    Dim WithEvents m_VideoBuffer As JitterBuffer
    Dim WithEvents m_AudioBuffer As JitterBuffer

    ''' <summary>
    ''' Starts True, so no video reaches the buffer until a key frame has been seen.
    ''' </summary>
    Dim m_NeedKeyFrame As Boolean = True

    ' -- RTCP index 
    Dim m_PLICount As Integer = 0
    ''' <summary>
    ''' While a key frame is needed, SendPLIIfNeeded sends on its 1st, 9th, 17th… call.
    ''' </summary>
    Const PLI_INTERVAL As Integer = 8

    Private Sub InitializeTiming()
        m_VideoRTP = New RTPToNTP(VIDEO_CLOCK_RATE)
        m_AudioRTP = New RTPToNTP(AUDIO_SAMPLE_RATE)
        ' The clock is created before the buffers because both buffers are constructed with it.
        m_Clock = New JitterClock(m_LowLatency)
        ' Old buffers are disposed before being replaced, so re-initialising does not leave the
        ' previous buffers alive and raising FrameReady.
        DisposeBuffers()
        m_VideoBuffer = New JitterBuffer(m_Clock, "V")
        m_AudioBuffer = New JitterBuffer(m_Clock, "A")
        ' A fresh buffer holds no reference frame, so decoding must restart from a key frame and
        ' the PLI counter restarts at 0.
        m_NeedKeyFrame = True
        m_PLICount = 0
        m_LastAudioTimestamp = 0
    End Sub

    ' -- Codecs
    Dim m_AudioCodec As OpusCodec

    Private Sub InitializeCodecs()
        DisposeCodecs()
        ' Opus is set up for 48000 Hz stereo. Only a decoder is created, because this class only
        ' decodes audio it receives.
        m_AudioCodec = New OpusCodec(AUDIO_SAMPLE_RATE, WebRTCInstance.AUDIO_CHANNELS, 20)
        m_AudioCodec.CreateDecoder()
    End Sub

    Private Sub DisposeCodecs()
        If m_AudioCodec IsNot Nothing Then
            m_AudioCodec.Dispose()
            m_AudioCodec = Nothing
        End If
    End Sub

    Private Sub DisposeBuffers()
        If m_VideoBuffer IsNot Nothing Then
            m_VideoBuffer.Dispose()
            m_VideoBuffer = Nothing
        End If

        If m_AudioBuffer IsNot Nothing Then
            m_AudioBuffer.Dispose()
            m_AudioBuffer = Nothing
        End If
    End Sub

    Public Sub DoNeedKeyFrame()
        If m_NeedKeyFrame = False Then
            m_NeedKeyFrame = True
        End If
    End Sub

    ''' <summary>
    ''' Every key frame counts in the statistics, but only the first one after a request clears the
    ''' flag. Resetting the count makes the next request send a PLI immediately.
    ''' </summary>
    Private Sub CheckKeyFrame(d As WebRTCData)
        If IsKeyFrame(d) Then
            m_VideoReceiveStatistics.KeyFrames += 1
            If m_NeedKeyFrame Then
                m_NeedKeyFrame = False
                m_PLICount = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' The PLI is sent only when the count is 0, and the count wraps at PLI_INTERVAL. Example:
    ''' calls 1 to 8 send once, then call 9 sends again.
    ''' </summary>
    Public Sub SendPLIIfNeeded()
        If m_NeedKeyFrame Then
            If m_PLICount = 0 Then
                SendPLI()
            End If

            m_PLICount = m_PLICount + 1

            If m_PLICount >= PLI_INTERVAL Then
                m_PLICount = 0
            End If
        End If

    End Sub

    Protected Function IsKeyFrame(d As WebRTCData) As Boolean
        ' Matches the codec name exactly. Any other name yields False.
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

    Private Function IsDecodableFrame(d As WebRTCData) As Boolean
        If d.Data Is Nothing Then
            Return False
        End If

        ' While waiting for a key frame, only key frames pass and delta frames are dropped. With a
        ' codec name that IsKeyFrame does not recognise, nothing passes.
        If Me.NeedKeyFrame Then
            If IsKeyFrame(d) Then
                Return True
            End If
            Return False
        End If

        Return True
    End Function

    Protected ReadOnly Property NeedKeyFrame As Boolean
        Get
            Return m_NeedKeyFrame
        End Get
    End Property

    ' ---- Public API (Checked)
    Protected m_ServerMode As Boolean
    Protected m_VideoReceiveStatistics As WebRTCStatistics
    Protected m_VideoSendStatistics As WebRTCStatistics
    Protected m_AudioReceiveStatistics As WebRTCStatistics
    Protected m_AudioSendStatistics As WebRTCStatistics

    ' Supply encoded data
    Public Sub QueueFrame(d As WebRTCData)
        ' Mapping uses the video stream's sender-report state. A result of 0 or less drops the
        ' frame before any check or statistic.
        Dim rtpTS As Long = m_VideoRTP.GetTimestamp(d.Timestamp)

        If rtpTS > 0 Then
            ' -- Validation: Discard invalid frozen frames
            If IsDecodableFrame(d) = False Then
                Return
            End If

            ' -- Statistics
            CheckKeyFrame(d)

            ' -- Write to buffer
            d.Timestamp = rtpTS
            m_VideoBuffer.Write(d)
        End If

    End Sub

    Dim m_LastAudioTimestamp As Long = 0

    ' Supply encoded data
    Public Sub QueueSamples(d As WebRTCData)
        ' A packet with no data gets a timestamp 960 past the previous one, so it still takes a
        ' slot in the buffer. Example: previous 10000 gives 10960.
        If d.Data Is Nothing Then
            d.Timestamp = CLng(m_LastAudioTimestamp + 960.0)
        End If

        ' Holds the timestamp from before RTP mapping, so synthesized timestamps follow on from
        ' the caller's values.
        m_LastAudioTimestamp = d.Timestamp

        Dim rtpTS As Long = m_AudioRTP.GetTimestamp(d.Timestamp)

        If rtpTS > 0 Then
            d.Timestamp = rtpTS
            m_AudioBuffer.Write(d)
        End If
    End Sub

    Private Sub m_AudioBuffer_FrameReady(sender As Object, e As JitterBufferEventArgs) Handles m_AudioBuffer.FrameReady
        m_AudioReceiveStatistics.Latency = m_AudioBuffer.Latency
        ' Decodes whatever the buffer released, including entries whose Data is Nothing.
        Dim b As PCMBuffer = m_AudioCodec.Decode(e.Data.Data)

        If b IsNot Nothing Then
            Dim arg As New WebRTCSamplesArrivedEventArgs
            arg.ClockRate = AUDIO_SAMPLE_RATE
            arg.Channels = 2

            arg.Samples = b.Data
            arg.SamplesLength = b.Length
            ' Shifts the timestamp back by the decoder's reported delay.
            arg.Timestamp = e.Data.Timestamp - m_AudioCodec.GetDecoderDelayNs

            OnSamplesArrived(arg)

            ' Samples decoded from an entry without data are counted as lost, and the sample count
            ' is Length/4. Example: Length 3840 gives 960.
            If e.Data.Data Is Nothing Then
                SamplesDecoded(CInt(b.Length / 4), AUDIO_SAMPLE_RATE, 0, True, False)
            Else
                SamplesDecoded(CInt(b.Length / 4), AUDIO_SAMPLE_RATE, 0, False, False)
            End If
        End If
    End Sub

    Private Sub m_VideoBuffer_FrameReady(sender As Object, e As JitterBufferEventArgs) Handles m_VideoBuffer.FrameReady
        m_VideoReceiveStatistics.Latency = m_VideoBuffer.Latency
        Dim d As WebRTCData = e.Data

        Dim arg As New WebRTCFrameArrivedEventArgs
        ' Copies the buffered fields into the event argument. Listeners report back through
        ' KeyFrameNeeded, Width and Height, which are read after the event.
        arg.Data.Data = d.Data
        arg.Data.Index = d.Index
        arg.Data.Length = d.Length
        arg.Data.Timestamp = d.Timestamp
        OnFrameArrived(arg)

        If arg.KeyFrameNeeded = False Then
            SamplesDecoded(1, arg.Width, arg.Height, False, True)
        Else
            ' A listener that cannot use the frame sets KeyFrameNeeded. This re-arms the key-frame
            ' wait, and the frame is counted as lost.
            DoNeedKeyFrame()
            SamplesDecoded(1, arg.Width, arg.Height, True, True)
        End If
    End Sub

    ''' <summary>
    ''' widthorsamplerate carries the width for video and the sample rate for audio, with height 0
    ''' for audio.
    ''' </summary>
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

    Public Sub SamplesDecoded(samples As Integer, widthorsamplerate As Integer, height As Integer, corrupt As Boolean, video As Boolean)
        If video Then
            ' Corrupt input only raises the lost counter, so the last good dimensions stay in the
            ' record.
            If corrupt Then
                m_VideoReceiveStatistics.FramesSamplesLost += samples
            Else
                m_VideoReceiveStatistics.FramesSamples += samples
                m_VideoReceiveStatistics.WidthSampleRate = widthorsamplerate
                m_VideoReceiveStatistics.Height = height
            End If
        Else
            If corrupt Then
                m_AudioReceiveStatistics.FramesSamplesLost += samples
            Else
                m_AudioReceiveStatistics.FramesSamples += samples
                m_AudioReceiveStatistics.WidthSampleRate = widthorsamplerate
                m_AudioReceiveStatistics.Height = height
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records the address only in the receive statistics of the matching stream.
    ''' </summary>
    Protected Sub ConnectionEstablished(address As String, video As Boolean)
        If video Then
            m_VideoReceiveStatistics.Address = address
        Else
            m_AudioReceiveStatistics.Address = address
        End If
    End Sub


    ''' <summary>
    ''' Subclasses raise these events through the protected On… methods below.
    ''' </summary>
    Public Event OfferAnswerCreated(sender As Object, e As WebRTCInstanceEventArgs)
    Public Event CandidateCreated(sender As Object, e As WebRTCInstanceEventArgs)
    Public Event LinkUp(sender As Object, e As WebRTCInstanceEventArgs)
    Public Event LinkDown(sender As Object, e As WebRTCInstanceEventArgs)
    Public Event UnhandledException(sender As Object, e As WebRTCInstanceExceptionArgs)
    Public Event ProcessRTCP(sender As Object, e As WebRTCProcessRTCPEventArgs)
    Public Event FrameArrived(sender As Object, e As WebRTCFrameArrivedEventArgs)
    Public Event SamplesArrived(sender As Object, e As WebRTCSamplesArrivedEventArgs)
    Public Event CodecChanged(sender As Object, e As System.EventArgs)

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

    ''' <summary>
    ''' Raises UnhandledException for errors that subclasses report.
    ''' </summary>
    Protected Sub OnUnhancedException(e As WebRTCInstanceExceptionArgs)
        RaiseEvent UnhandledException(Me, e)
    End Sub

    Protected Sub OnReceiveSR(r As WebRTCSREventArgs)
        ' Sender reports update the mapper for their own stream, and other stream types are
        ' ignored. QueueFrame and QueueSamples read these mappers.
        If r.StreamType = WebRTCStreamType.Video Then
            m_VideoRTP.Update(r)
        ElseIf r.StreamType = WebRTCStreamType.Audio Then
            m_AudioRTP.Update(r)
        End If
    End Sub

    Protected Sub OnProcessRTCP(r As WebRTCProcessRTCPEventArgs)
        RaiseEvent ProcessRTCP(Me, r)
    End Sub

    Protected Sub OnInitialize()
        InitializeCodecs()
        InitializeTiming()
    End Sub

    ' -- Publics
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
    ''' Replaces all four records, which clears every counter. Audio is always labelled opus, and
    ''' video takes the current codec name.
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

    Public Sub FillStats(name As String, l As Dictionary(Of String, WebRTCStatistics))
        ' Dictionary.Add throws if a key already exists, so reusing a name with the same
        ' dictionary fails.
        l.Add("Video In " + name, m_VideoReceiveStatistics)
        l.Add("Audio In " + name, m_AudioReceiveStatistics)
        l.Add("Video Out " + name, m_VideoSendStatistics)
        l.Add("Audio Out " + name, m_AudioSendStatistics)
    End Sub


    Protected Sub OnCodecChange()
        ' Only the video records are relabelled, because the audio codec stays fixed.
        m_VideoReceiveStatistics.Codec = m_CodecName
        m_VideoSendStatistics.Codec = m_CodecName
        RaiseEvent CodecChanged(Me, System.EventArgs.Empty)
    End Sub

    Protected Const RENDER_CORRUPT_FRAMES As Boolean = False

    ''' <summary>
    ''' Default value that the constructor overwrites. IsKeyFrame and the statistics labels read it.
    ''' </summary>
    Protected m_CodecName As String = "VP8"

    Public ReadOnly Property CodecName As String
        Get
            Return m_CodecName
        End Get
    End Property

    ''' <summary>
    ''' Passed to the JitterClock when timing is initialised.
    ''' </summary>
    Protected m_LowLatency As Boolean = False

    ' ---- Debug
    Private m_Logging As Boolean = False

    Public Property Logging() As Boolean
        Get
            Return m_Logging
        End Get
        Set(Value As Boolean)
            m_Logging = Value
        End Set
    End Property
End Class
