' Bridges a WebRTC instance base class to an IceLink connection that carries one audio stream and
' one video stream. CreateConnection builds the sources, sinks, streams and connection, and
' ResetConnection rebuilds them whenever a new offer or answer or a codec switch needs a fresh
' connection. Offers, answers and candidates leave through the base-class events as converted JSON
' and come back through ReceiveOfferAnswer and ReceiveCandidate. Outgoing frames pass SendFrame
' only while linked up, and video timestamps fix the time origin for audio. RTCP control frames
' from both streams feed the send statistics, the NACK handler and the Opus loss setting, while
' OnTick turns receive statistics into REMB bitrate messages.
Imports VALMEBEX.IceLink
Imports PhoenixLibrary
Imports System.Drawing

Public Class IceLink3Instance
  Inherits WebRTCInstance

  Private WithEvents m_Connection As Connection
  Private m_VideoSource As DirectVideoSource
  Private m_AudioSource As OpusAudioSource
  Private m_VideoSink As DirectVideoSink
  Private m_AudioSink As OpusAudioSink
  Private WithEvents m_VideoStream As VideoStream
  Private WithEvents m_AudioStream As AudioStream
  Private m_Connected As Boolean
  Private m_Servers() As WebRTCServer
  ''' <summary>
  ''' Lock object for building, tearing down and applying descriptions or candidates to the
  ''' connection. Monitor locks are reentrant, so CreateConnection can call DestroyConnection while
  ''' already holding it.
  ''' </summary>
  Private m_ConnectionSync As Object = New Object()
  Public Const QUEUE_SIZE As Integer = 60
  ''' <summary>
  ''' Receives loss and receive-rate reports each tick and supplies the bandwidth that OnTick
  ''' advertises through REMB.
  ''' </summary>
  Private m_BWE As BandwidthEstimator = New BandwidthEstimator()

  ''' <summary>
  ''' Multiplier from kilobits to bits for the REMB bitrate. It is also used as the video NACK send
  ''' buffer length.
  ''' </summary>
  Private Const KTOBIT As Integer = 1000
  ''' <summary>
  ''' Bytes per kilobit (1000 bits / 8), used to turn bytes per second into kilobits per second.
  ''' </summary>
  Private Const BTOKBIT As Integer = 125

  ''' <summary>
  ''' A value of -1 means no video frame has been sent yet. The first sent frame sets it, and later
  ''' video timestamps are made relative to it.
  ''' </summary>
  Private m_StartVideoTimestamp As Long = -1
  ''' <summary>
  ''' Audio time origin in 48 kHz units, derived from the first video timestamp. While it is -1, all
  ''' audio frames are dropped.
  ''' </summary>
  Private m_StartAudioTimestamp As Long = -1
  Private m_StartVideoClock As Long = -1
  ''' <summary>
  ''' Ensures the audio stream's first-send ticks are set only once, by the first audio frame that
  ''' is accepted.
  ''' </summary>
  Private m_StartAudioClockSet As Boolean = False

  Private m_VideoNACKHandler As NACKHandler

#Region "Stats"

  ''' <summary>
  ''' Combines audio and video receive rates into one loss fraction. Example: 300 packets/s with 6
  ''' lost gives 0.02, and 250000 bytes/s / 125 gives 2000 kbit/s for the report.
  ''' </summary>
  Protected Overrides Sub OnTick()
    MyBase.OnTick()

    Dim bwe = m_BWE
    If bwe IsNot Nothing Then
      Dim videorecv = m_VideoReceiveStatistics
      Dim audiorecv = m_AudioReceiveStatistics

      Dim totPPS As Long = videorecv.PacketsPerSecond + audiorecv.PacketsPerSecond
      Dim totPLPS As Long = videorecv.PacketsLostPerSecond + audiorecv.PacketsLostPerSecond
      ' With no packets received this tick, no report is made, but the current estimate is still
      ' advertised below.
      If totPPS > 0 Then
        Dim loss As Single = CSng(totPLPS / CDbl(totPPS))
        bwe.Report(loss, CLng(((videorecv.BytesPerSecond + audiorecv.BytesPerSecond) / BTOKBIT)))
      End If

      ' The estimator works in kilobits, so the value is scaled to bits per second for REMB.
      SendREMB(bwe.CurrentBandwidth * KTOBIT)
    End If

    Dim vnh = m_VideoNACKHandler
    If vnh IsNot Nothing Then
      vnh.UpdateSendStatisticsTick(m_VideoSendStatistics)
    End If
  End Sub

#End Region

#Region "Constructor"

  ''' <summary>
  ''' Builds the first connection at once, so m_Connection and the media objects exist before any
  ''' Connect or Receive call.
  ''' </summary>
  Public Sub New(ByVal servers() As WebRTCServer, ByVal serverMode As Boolean, ByVal codecName As String, ByVal lowLatency As Boolean)
    MyBase.New(serverMode, codecName, lowLatency)

    ' Sets 256 KiB socket receive and send buffers as library defaults. Sockets created after this
    ' point use them.
    VALMEBEX.IceLink.UdpSocket.DefaultReceiveBufferSize = CInt(&H40000)
    VALMEBEX.IceLink.UdpSocket.DefaultSendBufferSize = CInt(&H40000)
    VALMEBEX.IceLink.License.SetKey("YOUR-ICELINK-LICENSE-KEY")

    m_Servers = servers
    CreateConnection()
  End Sub

#End Region

#Region "Frame"

  Protected Overrides Sub OnFrameArrived(ByVal e As WebRTCFrameArrivedEventArgs)
    MyBase.OnFrameArrived(e)
    'note: frames should be in their raw format. Down-sampling is done by the instance, if it is supported by the underlying component.
  End Sub

  Protected Overrides Sub OnSamplesArrived(ByVal e As WebRTCSamplesArrivedEventArgs)
    MyBase.OnSamplesArrived(e)
    'note: samples should be in the format of the instance. Re sampling is done by the instance, if it is supported by the underlying component.
  End Sub

#End Region

#Region "Connection"

  ''' <summary>
  ''' Closes the connection first, then the sinks and sources, clearing each field. It is safe to
  ''' call again because each step checks for Nothing.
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
  ''' Replaces the whole media pipeline with fresh objects and resets statistics and timestamp
  ''' origins, so the next session starts its timing from zero again.
  ''' </summary>
  Private Sub CreateConnection()
    SyncLock (m_ConnectionSync)
      DestroyConnection()

      ResetStatistics()

      m_StartVideoTimestamp = -1
      m_StartAudioTimestamp = -1
      m_StartVideoClock = -1
      m_StartAudioClockSet = False

      m_VideoSource = New DirectVideoSource(Me)
      m_AudioSource = New OpusAudioSource(Me)
      m_VideoSink = New DirectVideoSink(Me)
      m_AudioSink = New OpusAudioSink(Me)

      ' Each stream pairs the local source as the library's output with the local sink as its
      ' input.
      m_VideoStream = New VALMEBEX.IceLink.VideoStream(DirectCast(m_VideoSource, VALMEBEX.IceLink.IVideoOutput), DirectCast(m_VideoSink, VALMEBEX.IceLink.IVideoInput))
      m_AudioStream = New VALMEBEX.IceLink.AudioStream(DirectCast(m_AudioSource, VALMEBEX.IceLink.IAudioOutput), DirectCast(m_AudioSink, VALMEBEX.IceLink.IAudioInput))

      m_VideoStream.NackConfig.SendBufferLength = KTOBIT
      ' The NACK handler is tied to this specific video stream, so it must be recreated each time
      ' the stream is rebuilt.
      m_VideoNACKHandler = New NACKHandler(m_VideoStream)

      ' Audio is passed before video, so that is the order of the streams on the connection.
      m_Connection = New VALMEBEX.IceLink.Connection(m_AudioStream, m_VideoStream)

      ' Jitter buffering is off for both streams, so received media is passed on without
      ' reordering delay.
      m_AudioStream.JitterConfig.DisableBuffering = True
      m_VideoStream.JitterConfig.DisableBuffering = True
      If (m_LowLatency) Then
        'drop all nacks
        m_VideoStream.NackConfig.ReceiveBufferLength = 1
      End If

      Dim servers As List(Of VALMEBEX.IceLink.IceServer) = New List(Of VALMEBEX.IceLink.IceServer)()
      ' Each configured WebRTCServer becomes an IceLink ICE server with its URL and credentials.
      For Each server As WebRTCServer In m_Servers
        servers.Add(New VALMEBEX.IceLink.IceServer(server.Server, server.Username, server.Password))
      Next
      m_Connection.IceServers = servers.ToArray()

      m_BWE.Reset()

      ' Lets the base class know that a new connection and streams are ready.
      OnInitialize()
    End SyncLock
  End Sub

  Public Overrides Sub Connect()
    If (Not (m_ServerMode)) Then
      'its not possible to create "new" offer after the first one
      'reset connection if m_Connection was already used
      If (m_Connection IsNot Nothing) Then
        If (m_Connection.State <> VALMEBEX.IceLink.ConnectionState.[New]) Then
          ResetConnection()
        End If
      End If

      CreateOfferAnswerInternal(True)
    End If
  End Sub

  ''' <summary>
  ''' Tears down the connection before the base class disposes itself.
  ''' </summary>
  Protected Overrides Sub DisposeInternal()
    DestroyConnection()
    MyBase.DisposeInternal()
  End Sub

#End Region

#Region "Local Description"

  ''' <summary>
  ''' Uses the current codec name with the 90 kHz RTP video clock. The format is marked packetized.
  ''' </summary>
  Friend Function CreateVideoFormat() As VALMEBEX.IceLink.VideoFormat
    '/video/90000
    Dim format As VALMEBEX.IceLink.VideoFormat = New VALMEBEX.IceLink.VideoFormat(m_CodecName, 90000)
    format.IsPacketized = True
    Return format
  End Function

  ''' <summary>
  ''' Only VP8 and H264 have packetizers; any other codec name throws a WebRTCException.
  ''' </summary>
  Friend Function CreateVideoPacketizer() As IceLink3Packetizer
    Select Case m_CodecName
      Case "VP8"
        Return New IceLink3VP8Packetizer()
      Case "H264"
        Return New IceLink3H264Packetizer()
      Case Else
        Throw New WebRTCException("Video Codec not supported: " & m_CodecName)
    End Select
  End Function

  Private Sub m_Connection_OnGatheringStateChange() Handles m_Connection.OnGatheringStateChange
    'note: you can update your signalling channel here
  End Sub

  ''' <summary>
  ''' Each locally gathered candidate is converted to browser-style WebRTC JSON and raised through
  ''' OnCandidateCreated for signalling.
  ''' </summary>
  Private Sub m_Connection_OnLocalCandidate(ByVal p1 As VALMEBEX.IceLink.Connection, ByVal p2 As VALMEBEX.IceLink.Candidate) Handles m_Connection.OnLocalCandidate
    Dim eventArgs As WebRTCInstanceEventArgs = New WebRTCInstanceEventArgs()
    eventArgs.JSON = IceLink3JSONHelper.ConvertToWebRTCCandidate(p2.ToJson())
    OnCandidateCreated(eventArgs)
  End Sub

  Private Sub m_Connection_OnLocalDescription(ByVal p1 As VALMEBEX.IceLink.Connection, ByVal p2 As VALMEBEX.IceLink.SessionDescription) Handles m_Connection.OnLocalDescription
    'note: you can update your signalling channel here
  End Sub

  ''' <summary>
  ''' Stops the sources and raises link-down before rebuilding, so no media is sent on the old
  ''' connection. OnLinkDown is raised even if the link was never up.
  ''' </summary>
  Private Sub ResetConnection()
    OnLinkDownInternal()
    CreateConnection()
  End Sub

  Public Overrides Sub ReceiveEndCall()
    ResetConnection()
  End Sub

  ''' <summary>
  ''' Gathers the rtpmap format names from every media section. VP8 is chosen over H264 when both
  ''' appear, and the codec is left unchanged when neither appears.
  ''' </summary>
  Private Sub ConfigureCodec(ByVal s As VALMEBEX.IceLink.SessionDescription)
    'check for singalling and change codec type
    Dim codecs As List(Of String) = New List(Of String)
    If (s Is Nothing OrElse s.SdpMessage Is Nothing) Then
      Return
    End If
    For Each media_desc As VALMEBEX.IceLink.Sdp.MediaDescription In s.SdpMessage.MediaDescriptions
      For Each att As VALMEBEX.IceLink.Sdp.Attribute In media_desc.MediaAttributes
        Dim tmp As VALMEBEX.IceLink.Sdp.Rtp.MapAttribute = TryCast(att, VALMEBEX.IceLink.Sdp.Rtp.MapAttribute)
        If (tmp IsNot Nothing) Then
          codecs.Add(tmp.FormatName)
        End If
      Next
    Next

    If codecs.Contains("VP8") Then
      If (m_CodecName <> "VP8") Then
        m_CodecName = "VP8"
        ' A codec change needs a fresh connection, because the streams and packetizer are built
        ' from m_CodecName.
        ResetConnection()
        OnCodecChange()
      End If
    ElseIf codecs.Contains("H264") Then
      If (m_CodecName <> "H264") Then
        m_CodecName = "H264"
        ResetConnection()
        OnCodecChange()
      End If
    End If
  End Sub

  ''' <summary>
  ''' In server mode, a connection that has already been used is rebuilt first. ConfigureCodec may
  ''' rebuild it again, so the remote description is applied only after both steps, on whatever
  ''' connection is current.
  ''' </summary>
  Public Overrides Sub ReceiveOfferAnswer(ByVal json As String, ByVal peerId As String)
    If (m_ServerMode AndAlso m_Connection IsNot Nothing AndAlso m_Connection.State <> VALMEBEX.IceLink.ConnectionState.[New]) Then
      ResetConnection()
    End If
    json = IceLink3JSONHelper.ConvertFromWebRTCOffer(json)
    Dim sd As VALMEBEX.IceLink.SessionDescription = VALMEBEX.IceLink.SessionDescription.FromJson(json)

    If (m_ServerMode) Then
      ConfigureCodec(sd)
    End If

    Dim future As VALMEBEX.IceLink.Future(Of VALMEBEX.IceLink.SessionDescription) = Nothing
    SyncLock (m_ConnectionSync)
      future = m_Connection.SetRemoteDescription(sd)
      ' The result is checked right away without waiting. Only an already-failed future is
      ' reported here, through the base-class exception event.
      If future.State = VALMEBEX.IceLink.FutureState.Failed Then
        Dim e As WebRTCInstanceExceptionArgs = New WebRTCInstanceExceptionArgs()
        e.Exception = future.Exception
        OnUnhancedException(e)
      End If
    End SyncLock

    ' In server mode, the received description is an offer, so an answer is built and sent at
    ' once.
    If (m_ServerMode) Then
      CreateOfferAnswerInternal(False)
    End If
  End Sub

#End Region

#Region "Stats"

  ''' <summary>
  ''' REMB is sent only once the video sink knows the remote SSRC (not 0). The field is copied to a
  ''' local first because DestroyConnection may clear it meanwhile.
  ''' </summary>
  Private Sub SendREMB(ByVal bitrate As Integer)
    Dim videoSink As DirectVideoSink = m_VideoSink 'Could be null after unyield
    If (videoSink IsNot Nothing AndAlso videoSink.SSRC <> 0) Then
      Dim REMB As REMBControlFrame = New REMBControlFrame()
      REMB.Bitrate = CType(bitrate, Integer)
      REMB.NumSSRC = 1
      REMB.SSRC = videoSink.SSRC
      SendControlFrame(REMB)
      ' Records the advertised bitrate so the receive statistics show what was requested from the
      ' peer.
      m_VideoReceiveStatistics.EstimatedBitrate = bitrate
    End If
  End Sub

  ''' <summary>
  ''' Adds one packet and its byte length per buffer to the audio or video receive counters. A null
  ''' array adds nothing.
  ''' </summary>
  Friend Sub PacketsRecieved(ByVal db() As DataBuffer, ByVal video As Boolean)
    If (db IsNot Nothing) Then
      For Each buf As DataBuffer In db
        If (video) Then
          m_VideoReceiveStatistics.Bytes += buf.Length
          m_VideoReceiveStatistics.Packets += 1
        Else
          m_AudioReceiveStatistics.Bytes += buf.Length
          m_AudioReceiveStatistics.Packets += 1
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Adds the given count to the lost-packet counter of the chosen receive stream.
  ''' </summary>
  Friend Sub PacketsLost(ByVal num As Integer, ByVal video As Boolean)
    If (video) Then
      m_VideoReceiveStatistics.PacketsLost += num
    Else
      m_AudioReceiveStatistics.PacketsLost += num
    End If
  End Sub

  ''' <summary>
  ''' Adds one packet and its byte length per buffer to the audio or video send counters. A null
  ''' array adds nothing.
  ''' </summary>
  Friend Sub PacketsSent(ByVal db() As DataBuffer, ByVal video As Boolean)
    If (db IsNot Nothing) Then
      For Each buf As DataBuffer In db
        If (video) Then
          m_VideoSendStatistics.Bytes += buf.Length
          m_VideoSendStatistics.Packets += 1
        Else
          m_AudioSendStatistics.Bytes += buf.Length
          m_AudioSendStatistics.Packets += 1
        End If
      Next
    End If
  End Sub

#End Region

#Region "Create Offer Answer"

  ''' <summary>
  ''' Blocks until the library produces the description, then sets it as local under the connection
  ''' lock before publishing it.
  ''' </summary>
  Private Sub CreateOfferAnswerInternal(ByVal offer As Boolean)
    Dim future As VALMEBEX.IceLink.Future(Of VALMEBEX.IceLink.SessionDescription) = Nothing
    If (offer) Then
      future = m_Connection.CreateOffer()
    Else
      future = m_Connection.CreateAnswer()
    End If
    Dim sd As VALMEBEX.IceLink.SessionDescription = future.WaitForResult()

    SyncLock (m_ConnectionSync)
      m_Connection.SetLocalDescription(sd)
    End SyncLock

    Dim args As WebRTCInstanceEventArgs = New WebRTCInstanceEventArgs()
    ' One dash-free GUID names the media stream shared by all sections. Each section with an SSRC
    ' gets its own track GUID in msid, mslabel and label attributes.
    Dim guid As String = System.Guid.NewGuid().ToString().Replace("-", "")
    For Each media_desc As VALMEBEX.IceLink.Sdp.MediaDescription In sd.SdpMessage.MediaDescriptions
      Dim attributes() As VALMEBEX.IceLink.Sdp.Attribute = media_desc.GetSsrcAttributes()
      ' Only the first SSRC attribute of a section is used, and sections without one get no stream
      ' labels.
      If (attributes IsNot Nothing AndAlso attributes.Length > 0 AndAlso TypeOf (attributes(0)) Is VALMEBEX.IceLink.Sdp.Rtp.SsrcAttribute) Then
        Dim attr As VALMEBEX.IceLink.Sdp.Rtp.SsrcAttribute = CType(attributes(0), VALMEBEX.IceLink.Sdp.Rtp.SsrcAttribute)
        Dim guid2 As String = System.Guid.NewGuid().ToString()
        media_desc.AddMediaAttribute(New VALMEBEX.IceLink.Sdp.Rtp.SsrcAttribute(attr.SynchronizationSource, "msid", guid & " " & guid2))
        media_desc.AddMediaAttribute(New VALMEBEX.IceLink.Sdp.Rtp.SsrcAttribute(attr.SynchronizationSource, "mslabel", guid))
        media_desc.AddMediaAttribute(New VALMEBEX.IceLink.Sdp.Rtp.SsrcAttribute(attr.SynchronizationSource, "label", guid2))
      End If
    Next
    ' The SDP with the added attributes is converted to WebRTC JSON and raised through
    ' OnOfferAnswerCreated.
    args.JSON = IceLink3JSONHelper.ConvertToWebRTCOffer(sd.ToJson())
    OnOfferAnswerCreated(args)

    If (offer) Then
      'note: you can update your signalling channel here
    End If
  End Sub

  ''' <summary>
  ''' Converts browser-style candidate JSON back to IceLink form and adds it to the current
  ''' connection under the lock.
  ''' </summary>
  Public Overrides Sub ReceiveCandidate(ByVal json As String, ByVal peerId As String)
    json = IceLink3JSONHelper.ConvertFromWebRTCCandidate(json)
    Dim can As VALMEBEX.IceLink.Candidate = VALMEBEX.IceLink.Candidate.FromJson(json)
    SyncLock (m_ConnectionSync)
      m_Connection.AddRemoteCandidate(can)
    End SyncLock
  End Sub

  Private Sub m_Connection_OnSignallingStateChange(ByVal p As VALMEBEX.IceLink.Connection) Handles m_Connection.OnSignallingStateChange
    'note: you can update your signalling channel here
  End Sub

  ''' <summary>
  ''' Link up and link down are raised only when the state crosses into or out of Connected.
  ''' m_Connected stops them being raised again.
  ''' </summary>
  Private Sub m_Connection_OnStateChange(ByVal p As VALMEBEX.IceLink.Connection) Handles m_Connection.OnStateChange
    'note: you can update your signalling channel here
    If (p.State = VALMEBEX.IceLink.ConnectionState.Connected) Then
      If (Not (m_Connected)) Then
        OnLinkUpInternal()
      End If
    Else

      If (m_Connected) Then
        OnLinkDownInternal()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Starts any source not already running before setting m_Connected, so SendFrame finds running
  ''' sources once it stops returning early.
  ''' </summary>
  Private Sub OnLinkUpInternal()
    If (Not (m_AudioSource.State = VALMEBEX.IceLink.MediaSourceState.Started)) Then
      m_AudioSource.Start()
    End If

    If (Not (m_VideoSource.State = VALMEBEX.IceLink.MediaSourceState.Started)) Then
      m_VideoSource.Start()
    End If

    OnLinkUp()
    m_Connected = True

    ' Only when exactly two active connection strings come back are they reported: the first with
    ' False and the second with True.
    Dim conns() As String = ConnectionInfo.GetActiveConnections(m_Connection)
    If conns.Length = 2 Then
      ConnectionEstablished(conns(0), False)
      ConnectionEstablished(conns(1), True)
    End If
  End Sub

  ''' <summary>
  ''' Waits for each source to stop before raising link-down, so the sources are stopped when a
  ''' rebuild follows.
  ''' </summary>
  Private Sub OnLinkDownInternal()
    If (m_AudioSource.State = VALMEBEX.IceLink.MediaSourceState.Started) Then
      Dim future As VALMEBEX.IceLink.Future(Of Object) = m_AudioSource.Stop()
      future.WaitForResult()
    End If
    If (m_VideoSource.State = VALMEBEX.IceLink.MediaSourceState.Started) Then
      Dim future As VALMEBEX.IceLink.Future(Of Object) = m_VideoSource.Stop()
      future.WaitForResult()
    End If

    OnLinkDown()
    m_Connected = False
  End Sub

#End Region

#Region "Send"

  ''' <summary>
  ''' Audio is sent only after the first video frame has fixed the audio origin. Each frame is
  ''' cloned so the caller's timestamp is left unchanged.
  ''' </summary>
  Public Overrides Sub SendFrame(ByVal data As WebRTCData)
    If (m_Connected = False) Then
      Return
    End If

    Dim audioSource As OpusAudioSource = m_AudioSource
    If (audioSource IsNot Nothing AndAlso audioSource.State = VALMEBEX.IceLink.MediaSourceState.Started) Then
      Dim startAudioTimestamp As Long = CType(m_StartAudioTimestamp, Long)
      If (startAudioTimestamp < 0) Then
        Return
      End If
      data = data.Clone()
      data.Timestamp -= startAudioTimestamp
      ' Frames stamped before the audio origin become negative and are dropped.
      If (data.Timestamp >= 0) Then
        If (audioSource.Send(data)) Then
          If (Not (m_StartAudioClockSet)) Then
            m_StartAudioClockSet = True
            ' The audio stream gets the same first-send ticks as video, so both streams share one
            ' wall-clock origin.
            StreamInfo.SetFirstSendTicks(m_AudioStream, CType(m_StartVideoClock, Long))
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' The first video frame sent fixes the origin: its timestamp becomes zero and later frames are
  ''' offset by it. Frames older than the origin are dropped.
  ''' </summary>
  Public Overrides Sub SendFrame(ByVal encodedData As WebRTCData, ByVal sz As Size)
    If (m_Connected = False) Then
      Return
    End If

    Dim videoSource As DirectVideoSource = m_VideoSource
    If (videoSource IsNot Nothing AndAlso videoSource.State = VALMEBEX.IceLink.MediaSourceState.Started) Then
      encodedData = encodedData.Clone()
      If (m_StartVideoTimestamp = -1) Then
        m_StartVideoTimestamp = encodedData.Timestamp
      End If
      encodedData.Timestamp = encodedData.Timestamp - m_StartVideoTimestamp
      If (encodedData.Timestamp >= 0) Then
        videoSource.Send(encodedData, sz)

        ' Done only for the first video frame. It stamps the wall clock and converts the 90 kHz
        ' origin to 48 kHz for audio. Example: 900000 * 48000 / 90000 = 480000.
        If (m_StartAudioTimestamp = -1) Then
          m_StartVideoClock = System.DateTime.UtcNow.Ticks
          StreamInfo.SetFirstSendTicks(m_VideoStream, CType(m_StartVideoClock, Long))
          Dim t As Long = m_StartVideoTimestamp
          t = t * 48000
          t = CLng(t / CDbl(90000))
          m_StartAudioTimestamp = t
        End If

      End If
    End If
  End Sub

#End Region

#Region "Receive"

  ''' <summary>
  ''' PLI becomes an RTCP event for the base class. SR and RR report blocks overwrite the video send
  ''' loss figures, so the last block wins. NACKs go to the NACK handler for resending.
  ''' </summary>
  Private Sub m_VideoStream_OnRaiseControlFrames(ByVal p() As VALMEBEX.IceLink.MediaControlFrame) Handles m_VideoStream.OnRaiseControlFrames
    Try
      If (p IsNot Nothing) Then
        For Each fr As VALMEBEX.IceLink.MediaControlFrame In p
          If TypeOf fr Is VALMEBEX.IceLink.PliControlFrame Then
            Dim meta As WebRTCProcessRTCPEventArgs = New WebRTCProcessRTCPEventArgs()
            meta.RTCP = New WebRTCRTCP() {New WebRTCRTCP()}
            meta.RTCP(0).Type = WebRTCRTCPType.PLI
            OnProcessRTCP(meta)
          ElseIf TypeOf fr Is VALMEBEX.IceLink.SRControlFrame Then
            Dim f1 As VALMEBEX.IceLink.SRControlFrame = CType(fr, VALMEBEX.IceLink.SRControlFrame)

            For Each block As VALMEBEX.IceLink.ReportBlock In f1.ReportBlocks
              m_VideoSendStatistics.PacketsLost = block.CumulativeNumberOfPacketsLost
              m_VideoSendStatistics.PacketLossPercent = block.PercentLost
            Next

            Dim meta As WebRTCSREventArgs = New WebRTCSREventArgs()
            meta.StreamType = WebRTCStreamType.Video
            meta.NTPTimestamp = f1.Timestamp.Ticks
            meta.RTPTimestamp = f1.RtpTimestamp
            OnReceiveSR(meta)
          ElseIf TypeOf fr Is VALMEBEX.IceLink.RRControlFrame Then
            Dim f1 As VALMEBEX.IceLink.RRControlFrame = CType(fr, VALMEBEX.IceLink.RRControlFrame)
            For Each block As VALMEBEX.IceLink.ReportBlock In f1.ReportBlocks
              m_VideoSendStatistics.PacketsLost = block.CumulativeNumberOfPacketsLost
              m_VideoSendStatistics.PacketLossPercent = block.PercentLost
            Next
          ElseIf TypeOf fr Is VALMEBEX.IceLink.GenericNackControlFrame Then
            m_VideoNACKHandler.ProcessNacks(CType(fr, VALMEBEX.IceLink.GenericNackControlFrame))
            m_VideoSendStatistics.ResentPackets = m_VideoNACKHandler.TotalResentPackets
          End If
        Next
      End If
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Clamps the reported loss to [0, 0.2] and adds 0.05 when it is nonzero, then passes it to Opus
  ''' as a whole percent. Example: 0.1 gives 15 and 0.5 gives 25, while 0 stays 0.
  ''' </summary>
  Private Sub OnPacketLoss(ByVal s As WebRTCStreamType, ByVal loss As Double)
    If s = WebRTCStreamType.Audio Then
      Dim audioSource As OpusAudioSource = m_AudioSource
      If (audioSource IsNot Nothing) Then
        'do fractional packet loss tracking
        m_AudioSendStatistics.PacketLossPercent = loss
        ' 20% is the max
        If loss > 0.2 Then
          loss = 0.2
        End If

        If loss < 0 Then
          loss = 0
        End If

        If loss > 0 Then
          loss += 0.05
        End If

        audioSource.SetPacketLoss(CInt(loss * 100))
      End If
    End If
  End Sub

  ''' <summary>
  ''' Only SR and RR frames are handled for audio, and every report block updates the lost count and
  ''' the Opus loss setting.
  ''' </summary>
  Private Sub m_AudioStream_OnRaiseControlFrames(ByVal p() As VALMEBEX.IceLink.MediaControlFrame) Handles m_AudioStream.OnRaiseControlFrames
    Try
      If (p IsNot Nothing) Then
        For Each fr As VALMEBEX.IceLink.MediaControlFrame In p
          If TypeOf fr Is VALMEBEX.IceLink.SRControlFrame Then
            Dim f1 As VALMEBEX.IceLink.SRControlFrame = CType(fr, VALMEBEX.IceLink.SRControlFrame)
            For Each block As VALMEBEX.IceLink.ReportBlock In f1.ReportBlocks
              m_AudioSendStatistics.PacketsLost = block.CumulativeNumberOfPacketsLost
              OnPacketLoss(WebRTCStreamType.Audio, block.PercentLost)
            Next

            Dim meta As WebRTCSREventArgs = New WebRTCSREventArgs
            meta.StreamType = WebRTCStreamType.Audio
            meta.NTPTimestamp = f1.Timestamp.Ticks
            meta.RTPTimestamp = f1.RtpTimestamp
            OnReceiveSR(meta)
          ElseIf TypeOf fr Is VALMEBEX.IceLink.RRControlFrame Then
            Dim f1 As VALMEBEX.IceLink.RRControlFrame = CType(fr, VALMEBEX.IceLink.RRControlFrame)
            For Each block As VALMEBEX.IceLink.ReportBlock In f1.ReportBlocks
              m_AudioSendStatistics.PacketsLost = block.CumulativeNumberOfPacketsLost
              OnPacketLoss(WebRTCStreamType.Audio, block.PercentLost)
            Next
          End If
        Next
      End If
    Catch ex As Exception

    End Try
  End Sub

#End Region

#Region "Control Frames"

  ''' <summary>
  ''' Sends a keyframe request to the peer through the video stream.
  ''' </summary>
  Protected Overrides Sub SendPLI()
    Dim pli As VALMEBEX.IceLink.PliControlFrame = New VALMEBEX.IceLink.PliControlFrame()
    SendControlFrame(pli)
  End Sub

  ''' <summary>
  ''' Every control frame, including REMB, is sent through the video stream's control path as a
  ''' one-element array.
  ''' </summary>
  Friend Sub SendControlFrame(ByVal m As VALMEBEX.IceLink.MediaControlFrame)
    m_VideoStream.ProcessControlFrames(New VALMEBEX.IceLink.MediaControlFrame() {m})
  End Sub

#End Region

End Class
