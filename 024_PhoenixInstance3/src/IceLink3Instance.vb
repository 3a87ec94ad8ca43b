' Bridges the base WebRTCInstance API to an IceLink connection that carries one audio stream and
' one video stream, each built from a local source and a sink. CreateConnection tears down and
' rebuilds the whole set under m_ConnectionSync, and ResetConnection first raises link-down before
' rebuilding. Signaling runs through JSON conversion helpers: a client offers from Connect, a
' server answers inside ReceiveOfferAnswer, and candidates flow both ways. Connection state events
' are queued to the thread pool and ordered by a sequence number before they start or stop the
' sources. The SendFrame overloads rebase timestamps to the first video frame, while OnTick and
' the RTCP control-frame handlers feed statistics and bandwidth estimates.
Imports PhoenixLibrary
Imports VALMEBEX.IceLink
Imports System.Threading

Public Class IceLink3Instance
    Inherits WebRTCInstance

    ''' <summary>
    ''' Replaced on every rebuild; because it is declared WithEvents, assigning a new connection
    ''' moves the Handles subscriptions onto it.
    ''' </summary>
    Private WithEvents m_Connection As Connection

    Private m_VideoSource As DirectVideoSource
    Private m_AudioSource As OpusAudioSource
    Private m_VideoSink As DirectVideoSink
    Private m_AudioSink As OpusAudioSink

    Private WithEvents m_VideoStream As VideoStream
    Private WithEvents m_AudioStream As AudioStream

    ''' <summary>
    ''' Set only by OnLinkUpInternal and OnLinkDownInternal; both SendFrame overloads drop data
    ''' while it is False.
    ''' </summary>
    Private m_Connected As Boolean

    Private m_ServerProvider As IWebRTCServerProvider

    ''' <summary>
    ''' Guards teardown, rebuild and every description or candidate call on m_Connection.
    ''' CreateConnection calls DestroyConnection while already holding it, which works because
    ''' SyncLock is re-entrant on the same thread.
    ''' </summary>
    Private m_ConnectionSync As Object = New System.Object

    Private m_StateSync As Object = New System.Object
    ''' <summary>
    ''' m_StateSeq is bumped once per state event, and m_StateSeqHandled holds the highest sequence
    ''' applied so far. A queued work item that runs after a newer one is therefore ignored.
    ''' </summary>
    Private m_StateSeq As Integer = 0
    Private m_StateSeqHandled As Integer = 0

    Public Const QUEUE_SIZE As Integer = 60

    Private m_BWE As New BandwidthEstimator
    Private m_BWEType As BandwidthEstimatorType = BandwidthEstimatorType.Version1
    ''' <summary>
    ''' BTOKBIT uses integer division, so it is 1000 \ 8 = 125. Dividing bytes per second by it
    ''' gives kbit/s; for example 250000 B/s / 125 = 2000.
    ''' </summary>
    Private Const KTOBIT = 1000
    Private Const BTOKBIT = (KTOBIT \ 8)
    ''' <summary>
    ''' A value of -1 means no origin has been captured yet. Each start value is subtracted from
    ''' later timestamps of its kind.
    ''' </summary>
    Private m_StartVideoTimestamp As Long = -1
    Private m_StartAudioTimestamp As Long = -1
    Private m_VideoNACKHandler As NACKHandler

    ''' <summary>
    ''' Stopwatch value captured at the first sent frame, or in ConfigureAudioOnly; it is added to
    ''' the rebased timestamps to form the system time passed to the sources.
    ''' </summary>
    Private m_BaseClock As Long = -1

    ''' <summary>
    ''' Counts ticks so that UpdateActiveConnection runs on every fifth OnTick.
    ''' </summary>
    Private m_TickCount As Integer = 0

    ''' <summary>
    ''' True only for Version1, which is also the constructor default. In that mode the local
    ''' BandwidthEstimator drives REMB from OnTick and the library's adaptation is turned off.
    ''' </summary>
    Private Function IsCustomBandwidthEstimator() As Boolean
        If m_BWEType = BandwidthEstimatorType.Version1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The receiver totals are refreshed before the base tick runs, and the per-second values are
    ''' read only after it.
    ''' </summary>
    Protected Overrides Sub OnTick()

        Dim videoReceiverStats As MediaReceiverStats = Nothing
        Dim audioReceiverStats As MediaReceiverStats = Nothing

        Call ConnectionInfo.GetReceiverStats(m_Connection, videoReceiverStats, audioReceiverStats)

        If videoReceiverStats IsNot Nothing Then
            m_VideoReceiveStatistics.Packets = videoReceiverStats.PacketsReceived
            m_VideoReceiveStatistics.PacketsLost = videoReceiverStats.PacketsLost
            m_VideoReceiveStatistics.Bytes = videoReceiverStats.BytesReceived
        End If

        If audioReceiverStats IsNot Nothing Then
            m_AudioReceiveStatistics.Packets = audioReceiverStats.PacketsReceived
            m_AudioReceiveStatistics.PacketsLost = audioReceiverStats.PacketsLost
            m_AudioReceiveStatistics.Bytes = audioReceiverStats.BytesReceived
        End If

        MyBase.OnTick()


        If Me.IsCustomBandwidthEstimator Then
            If m_BWE IsNot Nothing Then

                With m_VideoReceiveStatistics
                    Dim pps, plps, bps As Long
                    pps = .PacketsPerSecond
                    plps = .PacketsLostPerSecond


                    Dim plr As Single = 0
                    ' Loss ratio per second; for example 10 lost out of 500 received gives 0.02.
                    ' It stays 0 when either count is 0, which avoids dividing by zero.
                    If (pps > 0) And (plps > 0) Then
                        plr = plps / pps
                    End If

                    bps = .BytesPerSecond

                    ' The estimator only gets a sample when bytes actually arrived, but a REMB
                    ' carrying the current estimate is still sent on every tick.
                    If (bps > 0) Then
                        Call m_BWE.Report(plr, Math.Round(.BytesPerSecond / BTOKBIT))
                    End If

                    ' Scales the estimate back up by 1000; an estimate of 2000 becomes a REMB of
                    ' 2,000,000.
                    Call Me.SendREMB(m_BWE.CurrentBandwidth * KTOBIT)
                End With

            End If
        End If

        If (m_VideoNACKHandler IsNot Nothing) Then
            Call m_VideoNACKHandler.UpdateSendStatisticsTick(m_VideoSendStatistics)
        End If

        m_TickCount += 1
        ' For example, with ticks numbered 1 to 10, the active-connection refresh runs on ticks 5
        ' and 10.
        If (m_TickCount >= 5) Then
            m_TickCount = 0
            Call UpdateActiveConnection()
        End If

    End Sub

    ''' <summary>
    ''' Shared, so it affects library logging for every instance. Passing Nothing turns logging off
    ''' and removes the providers; otherwise the library's log is routed at debug level through a
    ''' LogProv wrapper around the given provider.
    ''' </summary>
    Public Shared Sub SetLogProvider(ByVal prov As IWebRTCLogProvider)
        If (prov Is Nothing) Then
            Log.LogLevel = LogLevel.None
            Log.RemoveProviders()
        Else
            Log.LogLevel = LogLevel.Debug
            Log.Provider = New LogProv(prov)
            Log.Provider.Level = LogLevel.Debug
        End If
    End Sub

    ''' <summary>
    ''' The UDP buffer defaults, 1048576 bytes each, are static settings and must be assigned before
    ''' CreateConnection builds the connection.
    ''' </summary>
    Public Sub New(ByVal serverProvider As IWebRTCServerProvider, ByVal serverMode As Boolean, ByVal codecName As String, ByVal lowLatency As Boolean, ByVal Optional bwType As BandwidthEstimatorType = BandwidthEstimatorType.Version1)
        MyBase.New(serverMode, codecName, lowLatency)

        UdpSocket.DefaultReceiveBufferSize = 1048576
        UdpSocket.DefaultSendBufferSize = 1048576

        VALMEBEX.IceLink.License.SetKey("YOUR-ICELINK-LICENSE-KEY")

        ' Must be assigned before CreateConnection, which reads it to choose the adaptation policy
        ' of each stream.
        m_BWEType = bwType
        m_ServerProvider = serverProvider
        Call Me.CreateConnection()
    End Sub

    Protected Overrides Sub OnFrameArrived(ByVal e As WebRTCFrameArrivedEventArgs)
        Call MyBase.OnFrameArrived(e)
    End Sub

    Protected Overrides Sub OnSamplesArrived(ByVal e As WebRTCSamplesArrivedEventArgs)
        Call MyBase.OnSamplesArrived(e)
    End Sub

    ''' <summary>
    ''' Closes the connection first and then destroys the sinks and sources. Each field is set to
    ''' Nothing afterwards, so a repeated call does nothing.
    ''' </summary>
    Private Sub DestroyConnection()
        SyncLock (m_ConnectionSync)
            If (m_Connection IsNot Nothing) Then
                m_Connection.Close()
                m_Connection = Nothing
            End If
            If (m_VideoSink IsNot Nothing) Then
                m_VideoSink.Destroy()
                m_VideoSink = Nothing
            End If
            If (m_AudioSink IsNot Nothing) Then
                m_AudioSink.Destroy()
                m_AudioSink = Nothing
            End If
            If (m_VideoSource IsNot Nothing) Then
                m_VideoSource.Destroy()
                m_VideoSource = Nothing
            End If
            If (m_AudioSource IsNot Nothing) Then
                m_AudioSource.Destroy()
                m_AudioSource = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clearing the statistics and the three timestamp origins makes the first frame sent on the
    ''' new connection set a fresh baseline.
    ''' </summary>
    Private Sub CreateConnection()

        SyncLock (m_ConnectionSync)
            Call Me.DestroyConnection()

            Call Me.ResetStatistics()
            m_StartVideoTimestamp = -1
            m_StartAudioTimestamp = -1
            m_BaseClock = -1

            'Init Video
            m_VideoSource = New DirectVideoSource(Me)

            m_AudioSource = New OpusAudioSource(Me)

            m_VideoSink = New DirectVideoSink(Me)
            m_AudioSink = New OpusAudioSink(Me)

            m_VideoStream = New VideoStream(m_VideoSource, m_VideoSink)
            m_AudioStream = New AudioStream(m_AudioSource, m_AudioSink)

            m_VideoStream.LocalDescriptionMediaId = "bG9jYWwtbWVkaWE"
            m_AudioStream.LocalDescriptionMediaId = "bG9jYWwtbWVkaWE"

            ' With the default estimator the library does no adaptation on either stream, and the
            ' bitrate is steered only by the REMB sent from OnTick. Otherwise video uses library
            ' adaptation while audio stays fixed.
            If Not (Me.IsCustomBandwidthEstimator()) Then
                m_VideoStream.BandwidthAdaptationPolicy = BandwidthAdaptationPolicy.Enabled
                m_AudioStream.BandwidthAdaptationPolicy = BandwidthAdaptationPolicy.Disabled
            Else
                m_VideoStream.BandwidthAdaptationPolicy = BandwidthAdaptationPolicy.Disabled
                m_AudioStream.BandwidthAdaptationPolicy = BandwidthAdaptationPolicy.Disabled
            End If

            ' Low-latency mode turns video NACK off and keeps a short jitter buffer of 50 for both
            ' streams; the other mode turns jitter buffering off completely.
            If (m_LowLatency) Then
                m_VideoStream.NackPolicy = NackPolicy.Disabled
                m_VideoStream.JitterConfig.BufferLength = 50
                m_AudioStream.JitterConfig.BufferLength = 50
            Else
                m_VideoStream.JitterConfig.DisableBuffering = True
                m_AudioStream.JitterConfig.DisableBuffering = True
            End If

            m_VideoStream.NackConfig.SendBufferLength = KTOBIT

            ' The audio stream is listed before the video stream in the connection's stream array.
            m_Connection = New Connection(New Stream() {m_AudioStream, m_VideoStream})
            m_Connection.KeepAliveInterval = 6000

            Dim servers As New List(Of VALMEBEX.IceLink.IceServer)
            ' A server with an empty or null username is added without credentials; any other
            ' server is added with its username and password.
            For Each server As WebRTCServer In m_ServerProvider.GetServers()
                If (String.IsNullOrEmpty(server.Username)) Then
                    servers.Add(New IceServer(server.Server))
                Else
                    servers.Add(New IceServer(server.Server, server.Username, server.Password))
                End If
            Next
            m_Connection.IceServers = servers.ToArray()

            ' Clears estimator state so that estimates from the previous connection do not carry
            ' over.
            m_BWE.Reset()


            ' Raised only after the sources, sinks, streams and servers are all in place, and
            ' while the lock is still held.
            Call Me.OnInitialize()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing in server mode. A client first resets any connection already in use, then
    ''' creates and raises its offer synchronously.
    ''' </summary>
    Public Overrides Sub Connect()
        If m_ServerMode = False Then
            Call Disconnect()
            CreateOfferAnswerInternal(True)
        End If
    End Sub

    ''' <summary>
    ''' A connection still in the New state has never been used, so it is left as it is instead of
    ''' being rebuilt.
    ''' </summary>
    Public Overrides Sub Disconnect()

        If (m_Connection IsNot Nothing) Then
            If Not (m_Connection.State = ConnectionState.New) Then
                Call Me.ResetConnection()
            End If
        End If

    End Sub

    Protected Overrides Sub DisposeInternal()

        Call Me.DestroyConnection()

        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' The 90000 clock rate matches the 90 kHz conversion in the video SendFrame. For H264 the
    ''' format uses packetization mode 1 and a non-strict level.
    ''' </summary>
    Friend Function CreateVideoFormat() As VideoFormat
        Dim format = New VideoFormat(m_CodecName, 90000)
        format.IsPacketized = True
        If (m_CodecName = "H264") Then
            format.LevelIsStrict = False
            format.PacketizationMode = "1"
        End If
        Return format
    End Function

    ''' <summary>
    ''' Only VP8 and H264 have packetizers; any other codec name throws.
    ''' </summary>
    Friend Function CreateVideoPacketizer() As IceLink3Packetizer
        Select Case m_CodecName
            Case "VP8"
                Return New IceLink3VP8Packetizer
            Case "H264"
                Return New IceLink3H264Packetizer
            Case Else
                Throw New WebRTCException("Video Codec not supported: " + m_CodecName)
        End Select
    End Function

    ''' <summary>
    ''' Converts the library candidate to the WebRTC JSON form and raises it off the connection's
    ''' callback thread.
    ''' </summary>
    Private Sub m_Connection_OnLocalCandidate(ByVal p1 As Connection, ByVal p2 As Candidate) Handles m_Connection.OnLocalCandidate
        Dim candidate As WebRTCInstanceEventArgs = New WebRTCInstanceEventArgs()
        candidate.JSON = IceLink3JSONHelper.ConvertToWebRTCCandidate(p2.ToJson())
        Call OnCandidateCreatedAsync(candidate)
    End Sub
    ''' <summary>
    ''' An exception escaping a thread-pool work item would end the process, so it is caught and
    ''' reported through OnUnhancedException.
    ''' </summary>
    Private Sub OnCandidateCreatedAsync(ByVal w As WebRTCInstanceEventArgs)
        ThreadPool.QueueUserWorkItem(Sub()


                                         Try
                                             Call OnCandidateCreated(w)
                                         Catch ex As Exception
                                             Dim instEx As New WebRTCInstanceExceptionArgs
                                             instEx.Exception = ex
                                             Call OnUnhancedException(instEx)
                                         End Try

                                     End Sub)
    End Sub

    ''' <summary>
    ''' Link-down comes first so that the sources are stopped and m_Connected is cleared before the
    ''' objects they belong to are replaced.
    ''' </summary>
    Private Sub ResetConnection()
        Call OnLinkDownInternal()
        Call Me.CreateConnection()
    End Sub

    Public Overrides Sub ReceiveEndCall()
        Call Me.ResetConnection()
    End Sub

    ''' <summary>
    ''' Gathers the rtpmap format names from every media section and prefers VP8 over H264. A codec
    ''' change rebuilds the connection so the new streams use it; if neither codec appears, the
    ''' current codec is kept.
    ''' </summary>
    Private Sub ConfigureCodec(ByVal s As SessionDescription)
        Dim availableCodecs As New List(Of String)
        If (s IsNot Nothing) Then
            If (s.SdpMessage IsNot Nothing) Then
                For Each media As VALMEBEX.IceLink.Sdp.MediaDescription In s.SdpMessage.MediaDescriptions
                    For Each att As VALMEBEX.IceLink.Sdp.Attribute In media.MediaAttributes
                        If (TypeOf att Is VALMEBEX.IceLink.Sdp.Rtp.MapAttribute) Then
                            Dim rtpmap As VALMEBEX.IceLink.Sdp.Rtp.MapAttribute = DirectCast(att, VALMEBEX.IceLink.Sdp.Rtp.MapAttribute)
                            availableCodecs.Add(rtpmap.FormatName)
                        End If
                    Next
                Next

            End If
        End If

        If (availableCodecs.Contains("VP8")) Then
            If (m_CodecName <> "VP8") Then
                m_CodecName = "VP8"
                Call ResetConnection()
                Call OnCodecChange()
            End If
        ElseIf (availableCodecs.Contains("H264")) Then
            If (m_CodecName <> "H264") Then
                m_CodecName = "H264"
                Call ResetConnection()
                Call OnCodecChange()
            End If
        End If

    End Sub

    Public Overrides Sub ReceiveOfferAnswer(ByVal json As String, ByVal peerId As String)
        Dim server As Boolean = m_ServerMode
        ' Integer 1 means the connection has left New. In the test below, True And 1 becomes -1
        ' And 1 = 1, which is non-zero, so the reset runs; if either side is false or 0, the
        ' result is 0.
        Dim exists As Integer = If(m_Connection Is Nothing OrElse m_Connection.State = ConnectionState.New, 0, 1)

        If (server And exists) Then
            Call ResetConnection()
        End If
        json = IceLink3JSONHelper.ConvertFromWebRTCOffer(json)
        Dim s As SessionDescription = SessionDescription.FromJson(json)

        ' This must come before SetRemoteDescription because ConfigureCodec may rebuild
        ' m_Connection, and the description has to land on the rebuilt connection.
        If (m_ServerMode) Then
            Call ConfigureCodec(s)
        End If

        Dim setDescriptionFuture As Future(Of SessionDescription)
        SyncLock (m_ConnectionSync)
            setDescriptionFuture = m_Connection.SetRemoteDescription(s)
            ' A rejection is reported rather than thrown, and a server still goes on to create its
            ' answer.
            If setDescriptionFuture.State = FutureState.Rejected Then
                Dim instanceEx As New WebRTCInstanceExceptionArgs
                instanceEx.Exception = setDescriptionFuture.Exception
                Call OnUnhancedException(instanceEx)
            End If
        End SyncLock

        'handle differently based on mode
        If (m_ServerMode) Then
            'server immediately creates answer
            Call CreateOfferAnswerInternal(False)
        End If

    End Sub
    ''' <summary>
    ''' Nothing is sent while the video sink's SSRC is still 0. A sent value is also recorded as the
    ''' estimated receive bitrate.
    ''' </summary>
    Private Sub SendREMB(ByVal bitrate As Integer)
        Dim vidSnk = Me.m_VideoSink
        If (vidSnk IsNot Nothing) Then
            If (vidSnk.SSRC <> 0) Then
                Call vidSnk.SendREMB(bitrate)
                m_VideoReceiveStatistics.EstimatedBitrate = bitrate
            End If
        End If
    End Sub

    Friend Sub PacketsRecieved(ByVal db() As DataBuffer, ByVal video As Boolean)

    End Sub

    Friend Sub PacketsLost(ByVal num As Integer, ByVal video As Boolean)

    End Sub

    ''' <summary>
    ''' Adds each buffer's length and one packet to the audio or video send counters; a Nothing
    ''' array is ignored.
    ''' </summary>
    Friend Sub PacketsSent(ByVal db() As DataBuffer, ByVal video As Boolean)
        If (db IsNot Nothing) Then
            For Each dataSent As DataBuffer In db
                If (video) Then
                    m_VideoSendStatistics.Bytes += dataSent.Length
                    m_VideoSendStatistics.Packets += 1
                Else
                    m_AudioSendStatistics.Bytes += dataSent.Length
                    m_AudioSendStatistics.Packets += 1
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Blocks until the offer or answer exists, sets it as the local description under the lock,
    ''' and raises it on the calling thread, unlike candidates, which are queued.
    ''' </summary>
    Private Sub CreateOfferAnswerInternal(ByVal offer As Boolean)
        Dim d As SessionDescription
        Dim fut As Future(Of SessionDescription) = Nothing

        If (offer) Then
            fut = m_Connection.CreateOffer()
        Else
            fut = m_Connection.CreateAnswer()
        End If

        d = fut.WaitForResult()


        SyncLock (m_ConnectionSync)
            m_Connection.SetLocalDescription(d)
        End SyncLock

        Dim o As New WebRTCInstanceEventArgs
        o.JSON = IceLink3JSONHelper.ConvertToWebRTCOffer(d.ToJson())
        Call OnOfferAnswerCreated(o)

    End Sub

    ''' <summary>
    ''' The JSON is converted back to the library format, and the candidate is added under the same
    ''' lock used by rebuilds.
    ''' </summary>
    Public Overrides Sub ReceiveCandidate(ByVal json As String, ByVal peerId As String)

        json = IceLink3JSONHelper.ConvertFromWebRTCCandidate(json)
        Dim c As Candidate = Candidate.FromJson(json)

        SyncLock (m_ConnectionSync)
            m_Connection.AddRemoteCandidate(c)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Any state other than Connected is treated as link-down.
    ''' </summary>
    Private Sub m_Connection_OnStateChange(ByVal p As Connection) Handles m_Connection.OnStateChange

        If (p.State = ConnectionState.Connected) Then
            OnStateChangeAsync(True)
        Else
            OnStateChangeAsync(False)
        End If

    End Sub
    Private Sub OnStateChangeAsync(ByVal connected As Boolean)
        ' Example: event 1 (connected) and event 2 (closed) are both queued. If 2 runs first, it
        ' sets the handled value to 2, and 1 is then dropped because 1 is not greater than 2.
        ' Interlocked keeps the numbering unique across callback threads.
        Dim seq As Integer = Interlocked.Increment(m_StateSeq)
        ThreadPool.QueueUserWorkItem(Sub()

                                         Try
                                             SyncLock (m_StateSync)
                                                 If (seq > m_StateSeqHandled) Then
                                                     m_StateSeqHandled = seq
                                                     If (connected) Then
                                                         ' Checking m_Connected keeps link-up and link-down
                                                         ' from being raised twice in a row.
                                                         If Not (m_Connected) Then
                                                             Call OnLinkUpInternal()
                                                         End If
                                                     Else
                                                         If (m_Connected) Then
                                                             Call OnLinkDownInternal()
                                                         End If
                                                     End If
                                                 End If
                                             End SyncLock
                                         Catch ex As Exception
                                             Dim instEx As New WebRTCInstanceExceptionArgs
                                             instEx.Exception = ex
                                             Call OnUnhancedException(instEx)
                                         End Try

                                     End Sub)
    End Sub


    ''' <summary>
    ''' Starts only the sources that are not running and raises OnLinkUp before m_Connected becomes
    ''' True, so frames are accepted only after handlers have seen link-up.
    ''' </summary>
    Private Sub OnLinkUpInternal()
        If (m_AudioSource.State <> MediaSourceState.Started) Then
            m_AudioSource.Start()
        End If
        If (m_VideoSource.State <> MediaSourceState.Started) Then
            m_VideoSource.Start()
        End If
        Call OnLinkUp()
        m_Connected = True
        Call Me.UpdateActiveConnection()
    End Sub

    ''' <summary>
    ''' Reports only when exactly two entries come back: the first with False and the second with
    ''' True.
    ''' </summary>
    Private Sub UpdateActiveConnection()
        Dim connections As String() = ConnectionInfo.GetActiveConnections(m_Connection)
        If (connections.Length = 2) Then
            Call ConnectionEstablished(connections(0), False)
            Call ConnectionEstablished(connections(1), True)
        End If
    End Sub

    ''' <summary>
    ''' Waits for both sources to stop before raising OnLinkDown and clearing m_Connected.
    ''' </summary>
    Private Sub OnLinkDownInternal()
        If (m_AudioSource.State = MediaSourceState.Started) Then
            Dim fut = m_AudioSource.Stop()
            fut.WaitForResult()
        End If
        If (m_VideoSource.State = MediaSourceState.Started) Then
            Dim fut = m_VideoSource.Stop()
            fut.WaitForResult()
        End If
        OnLinkDown()
        m_Connected = False
    End Sub

    ''' <summary>
    ''' Converts 48 kHz RTP units to ticks and adds the base clock. Multiplying before dividing
    ''' keeps precision; for example, 48000 gives 10,000,000 ticks, which is one second.
    ''' </summary>
    Private Function CalculateAudioSystemTime(ByVal rtpTime As Long) As Long
        Dim t As Long = rtpTime * TimeSpan.TicksPerSecond
        t = t / 48000
        t += m_BaseClock
        Return t
    End Function

    ''' <summary>
    ''' Lets audio flow without any video frame: the base clock is taken now and the audio origin is
    ''' set to 0, so audio timestamps are used as they arrive.
    ''' </summary>
    Public Sub ConfigureAudioOnly()
        If (m_BaseClock = -1) Then
            m_BaseClock = ManagedStopwatch.GetTimestamp
        End If
        If (m_StartAudioTimestamp = -1) Then
            m_StartAudioTimestamp = 0
        End If
    End Sub

    ''' <summary>
    ''' Audio is dropped until m_StartAudioTimestamp is set, either by the first video frame or by
    ''' ConfigureAudioOnly. The data is cloned so the caller's timestamp is not changed, and samples
    ''' older than the origin are discarded.
    ''' </summary>
    Public Overrides Sub SendFrame(ByVal data As WebRTCData)
        If Not m_Connected Then
            Return
        End If
        Dim audSrc = m_AudioSource
        If (audSrc IsNot Nothing) Then
            If (audSrc.State = MediaSourceState.Started) Then
                Dim startAudTimestamp As Long = m_StartAudioTimestamp
                If (startAudTimestamp >= 0) Then
                    data = data.Clone
                    data.Timestamp -= startAudTimestamp
                    If (data.Timestamp >= 0) Then
                        Dim t As Long = CalculateAudioSystemTime(data.Timestamp)
                        audSrc.Send(data, t)
                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Input timestamps are in ticks. The first frame fixes both the video origin and the base
    ''' clock. For example, a frame 0.5 s later is 5,000,000 ticks, which becomes 5,000,000 * 90000
    ''' / 10,000,000 = 45000 RTP units.
    ''' </summary>
    Public Overrides Sub SendFrame(ByVal encodedData As WebRTCData, ByVal sz As System.Drawing.Size)
        If Not m_Connected Then
            Return
        End If
        Dim vidSrc = m_VideoSource
        If (vidSrc IsNot Nothing) Then
            If (vidSrc.State = MediaSourceState.Started) Then
                encodedData = encodedData.Clone
                If (m_StartVideoTimestamp = -1) Then
                    m_StartVideoTimestamp = encodedData.Timestamp
                End If
                If (m_BaseClock = -1) Then
                    m_BaseClock = ManagedStopwatch.GetTimestamp
                End If
                encodedData.Timestamp -= m_StartVideoTimestamp

                If (encodedData.Timestamp >= 0) Then

                    Dim systemTS As Long = encodedData.Timestamp
                    systemTS += m_BaseClock


                    Dim timestamp As Long = encodedData.Timestamp
                    timestamp *= 90000
                    timestamp = Math.Round(timestamp / TimeSpan.TicksPerSecond)
                    encodedData.Timestamp = timestamp

                    vidSrc.Send(encodedData, sz, systemTS)

                    ' The first video timestamp is converted to 48 kHz units to become the audio
                    ' origin. For example, 20,000,000 ticks becomes 96000, so audio sent in that
                    ' clock is rebased to the same moment as the video.
                    If (m_StartAudioTimestamp = -1) Then
                        Dim audTS As Long = m_StartVideoTimestamp

                        audTS *= 48000
                        audTS = Math.Round(audTS / TimeSpan.TicksPerSecond)
                        m_StartAudioTimestamp = audTS
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' In library-adaptation mode, each REMB is clamped to 300000–2000000, or replaced by the fixed
    ''' bandwidth when one is set. The frame is swapped in the array only when the value changed.
    ''' NACK frames add to the receive-side resent count.
    ''' </summary>
    Private Sub m_VideoStream_OnProcessControlFrames(ByVal p As MediaControlFrame()) Handles m_VideoStream.OnProcessControlFrames
        Try

            If (p IsNot Nothing) Then
                For i = 0 To p.Length - 1
                    If (TypeOf p(i) Is RembControlFrame) Then
                        If (Not Me.IsCustomBandwidthEstimator) Then
                            Dim remb As RembControlFrame = DirectCast(p(i), RembControlFrame)
                            ' For example, mantissa 5000 with exponent 9 gives 2,560,000, which is
                            ' clamped to 2,000,000. The statistic below keeps the unclamped value.
                            Dim est As Long = remb.BitrateMantissa << remb.BitrateExponent

                            Dim curr As Long = est
                            If (curr > 2000000) Then
                                curr = 2000000
                            End If
                            If (curr < 300000) Then
                                curr = 300000
                            End If
                            If (m_BWE IsNot Nothing) Then
                                If (m_BWE.FixedBandwidth > 0) Then
                                    curr = m_BWE.FixedBandwidth * KTOBIT
                                End If
                            End If

                            If (est <> curr) Then
                                p(i) = New RembControlFrame(curr, remb.SsrcEntries)
                            End If

                            m_VideoReceiveStatistics.EstimatedBitrate = est
                        End If

                    ElseIf (TypeOf p(i) Is GenericNackControlFrame) Then
                        m_VideoReceiveStatistics.ResentPackets += GetNackCount(DirectCast(p(i), GenericNackControlFrame))
                    End If
                Next
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A PLI is forwarded as a single-entry RTCP event. SR and RR report blocks overwrite the send
    ''' loss figures, so the last block wins. An SR also raises OnReceiveSR with its NTP time
    ''' converted to ticks. NACKs add to the send-side resent count.
    ''' </summary>
    Private Sub m_VideoStream_OnRaiseControlFrames(ByVal p As MediaControlFrame()) Handles m_VideoStream.OnRaiseControlFrames
        Try

            If (p IsNot Nothing) Then
                For Each con As MediaControlFrame In p
                    If (TypeOf con Is PliControlFrame) Then
                        Dim pr As New WebRTCProcessRTCPEventArgs
                        pr.RTCP = New WebRTCRTCP() {New WebRTCRTCP}
                        pr.RTCP(0).Type = WebRTCRTCPType.PLI
                        Call OnProcessRTCP(pr)
                    ElseIf (TypeOf con Is SRControlFrame) Then
                        Dim sr As SRControlFrame = DirectCast(con, SRControlFrame)
                        For Each rb As ReportBlock In sr.ReportBlocks
                            m_VideoSendStatistics.PacketsLost = rb.CumulativeNumberOfPacketsLost
                            m_VideoSendStatistics.PacketLossPercent = rb.PercentLost
                        Next
                        Dim args As New WebRTCSREventArgs
                        args.StreamType = WebRTCStreamType.Video
                        args.NTPTimestamp = NetworkTimeProtocol.Absolute.NtpToTicks(sr.NtpTimestamp)
                        args.RTPTimestamp = sr.RtpTimestamp
                        Call OnReceiveSR(args)
                    ElseIf (TypeOf con Is RRControlFrame) Then
                        Dim rr As RRControlFrame = DirectCast(con, RRControlFrame)
                        For Each rb As ReportBlock In rr.ReportBlocks
                            m_VideoSendStatistics.PacketsLost = rb.CumulativeNumberOfPacketsLost
                            m_VideoSendStatistics.PacketLossPercent = rb.PercentLost
                        Next
                    ElseIf (TypeOf con Is GenericNackControlFrame) Then
                        m_VideoSendStatistics.ResentPackets += GetNackCount(DirectCast(con, GenericNackControlFrame))
                    ElseIf (TypeOf con Is RembControlFrame) Then
                        Dim c As RembControlFrame = DirectCast(con, RembControlFrame)

                    End If
                Next
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each GenericNack counts its own packet plus every set bit in its follow-up mask; for
    ''' example, bits 1 and 3 set gives 3.
    ''' </summary>
    Private Function GetNackCount(ByVal g As GenericNackControlFrame) As Integer
        If (g IsNot Nothing) Then
            If (g.GenericNacks IsNot Nothing) Then
                Dim cnt As Integer = 0
                For Each gn As GenericNack In g.GenericNacks
                    cnt += 1
                    For i = 1 To gn.LostPacketIdPlusLength
                        If (gn.GetLostPacketIdPlus(i)) Then
                            cnt += 1
                        End If
                    Next
                Next
                Return cnt
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Maps directly to the estimator's fixed bandwidth, which is scaled by 1000 where it is used;
    ''' 0 leaves the REMB values unchanged.
    ''' </summary>
    Public Overrides Property RemoteBandwidth As Integer
        Get
            If (m_BWE IsNot Nothing) Then
                Return m_BWE.FixedBandwidth
            End If
            Return 0
        End Get
        Set(value As Integer)
            If (m_BWE IsNot Nothing) Then
                m_BWE.FixedBandwidth = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Records the raw loss, then clamps it to 0–0.2 and adds 0.05 when it is positive, passing the
    ''' result as a percent. For example, 0.1 becomes 15, 0.5 becomes 25, and 0 stays 0.
    ''' </summary>
    Private Sub OnPacketLoss(ByVal s As WebRTCStreamType, ByVal loss As Double)
        If (s = WebRTCStreamType.Audio) Then
            Dim aud = m_AudioSource
            If (aud IsNot Nothing) Then
                m_AudioSendStatistics.PacketLossPercent = loss

                If (loss > 0.2) Then
                    loss = 0.2
                End If
                If (loss < 0) Then
                    loss = 0
                End If
                If (loss > 0) Then
                    loss += 0.05
                End If


                aud.SetPacketLoss(loss * 100)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Each SR or RR report block updates the audio loss count and feeds the percent lost into
    ''' OnPacketLoss. SRs also raise OnReceiveSR.
    ''' </summary>
    Private Sub m_AudioStream_OnRaiseControlFrames(ByVal p As MediaControlFrame()) Handles m_AudioStream.OnRaiseControlFrames
        Try

            If (p IsNot Nothing) Then
                For Each con As MediaControlFrame In p
                    If (TypeOf con Is SRControlFrame) Then
                        Dim sr As SRControlFrame = DirectCast(con, SRControlFrame)
                        For Each rb As ReportBlock In sr.ReportBlocks
                            m_AudioSendStatistics.PacketsLost = rb.CumulativeNumberOfPacketsLost
                            OnPacketLoss(WebRTCStreamType.Audio, rb.PercentLost)
                        Next
                        Dim args As New WebRTCSREventArgs
                        args.StreamType = WebRTCStreamType.Audio
                        args.NTPTimestamp = NetworkTimeProtocol.Absolute.NtpToTicks(sr.NtpTimestamp)
                        args.RTPTimestamp = sr.RtpTimestamp
                        Call OnReceiveSR(args)
                    ElseIf (TypeOf con Is RRControlFrame) Then
                        Dim rr As RRControlFrame = DirectCast(con, RRControlFrame)
                        For Each rb As ReportBlock In rr.ReportBlocks
                            m_AudioSendStatistics.PacketsLost = rb.CumulativeNumberOfPacketsLost
                            OnPacketLoss(WebRTCStreamType.Audio, rb.PercentLost)
                        Next
                    End If
                Next
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Asks the video sink to send an RTCP picture loss indication to the remote sender.
    ''' </summary>
    Protected Overrides Sub SendPLI()
        m_VideoSink.SendPLI()
    End Sub
End Class
