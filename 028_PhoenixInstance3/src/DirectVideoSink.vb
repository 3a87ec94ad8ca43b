' Receives video packets from IceLink and hands each complete frame to the owning
' IceLink3Instance. Each packet goes through ProcessFrameInternal. Its sequence number is checked
' for gaps; a gap requests a key frame and reports the loss. Receive statistics are then reported,
' and the packetizer created by the instance tries to build a frame. When the packetizer returns a
' buffer, its bytes are copied into a WebRTCData and queued. When the local SDP is built, the sink
' adds NACK/PLI and goog-remb feedback lines for its own format.
Imports VALMEBEX.IceLink
Imports PhoenixLibrary

Class DirectVideoSink
    Inherits VideoSink

    Private m_Instance As IceLink3Instance
    Private m_Codec As IceLink3Packetizer
    ''' <summary>
    ''' Last RTP sequence number accepted; 0 means none seen yet, so a packet numbered 0 restarts
    ''' the gap check as if it were the first.
    ''' </summary>
    Private m_LastSequenceNumber As Int64 = 0
    Private m_NACK As NACKBuffer
    ''' <summary>
    ''' SSRC of the latest packet's frame, refreshed on every packet and exposed by the SSRC
    ''' property.
    ''' </summary>
    Private m_SSRC As Int64 = 0

    Public Sub New(i As IceLink3Instance)
        MyBase.New(i.CreateVideoFormat())
        m_Instance = i
        m_Codec = i.CreateVideoPacketizer()
        m_NACK = New NACKBuffer(m_Instance)
    End Sub

    Protected Overrides Sub DoDestroy()
        ' The packetizer is destroyed and cleared, so a second call does nothing.
        If m_Codec IsNot Nothing Then
            m_Codec.Destroy()
            m_Codec = Nothing
        End If

    End Sub

    Protected Overrides Function DoProcessSdpMediaDescription(ByVal mediaDescription As VALMEBEX.IceLink.Sdp.MediaDescription, ByVal isOffer As Boolean, ByVal isLocalDescription As Boolean) As VALMEBEX.IceLink.Error
        ' The packetizer sees every description first, local or remote, offer or answer.
        m_Codec.ProcessSdpMediaDescription(mediaDescription, isOffer, isLocalDescription)
        If isLocalDescription = True Then

            ' Feedback lines are added only to the local description.
            mediaDescription.InsertNackPliAttribute(Me.InputFormat.Name, Me.InputFormat.ClockRate, Me.InputFormat.Parameters)

            Dim rtpAttIndex As Integer = -1
            ' rtpAttIndex receives the position of the rtpmap line, so the goog-remb feedback line
            ' goes right after it with the same payload type.
            Dim rtpAttr As Sdp.Rtp.MapAttribute = mediaDescription.GetRtpMapAttribute(Me.InputFormat.Name, Me.InputFormat.ClockRate, Me.InputFormat.Parameters, rtpAttIndex)
            'goog-remb is a google extension for bitrate
            mediaDescription.InsertMediaAttribute(New Sdp.Rtcp.FeedbackAttribute(rtpAttr.PayloadType, "goog-remb"), rtpAttIndex + 1)
        End If
        Return Nothing
    End Function

    Protected Overrides Sub DoProcessFrame(ByVal frame As VALMEBEX.IceLink.VideoFrame, ByVal inputBuffer As VALMEBEX.IceLink.VideoBuffer)
        ProcessFrameInternal(frame, inputBuffer)
    End Sub

    Public ReadOnly Property SSRC As Int64
        Get
            Return m_SSRC
        End Get
    End Property

    Private Sub ProcessFrameInternal(ByVal frame As VALMEBEX.IceLink.VideoFrame, ByVal inputBuffer As VALMEBEX.IceLink.VideoBuffer)

        m_SSRC = frame.SynchronizationSource

        ' Loss counting runs before the statistics call, so lost packets and the key-frame request
        ' are reported ahead of the packet counts.
        UpdateSequenceNumber(inputBuffer, frame)

        ' Called on every packet; the instance decides whether a PLI is actually sent.
        m_Instance.SendPLIIfNeeded()

        m_Instance.PacketsRecieved(inputBuffer.DataBuffers, True)

        ' A Nothing result means nothing is queued for this packet.
        Dim jpegBuf As VALMEBEX.IceLink.DataBuffer = m_Codec.Depacketize(frame, inputBuffer)

        If jpegBuf IsNot Nothing Then

            Dim data As New PhoenixLibrary.WebRTCData()
            data.Timestamp = frame.Timestamp
            ' ReDim to Length - 1 gives exactly Length bytes: a 1200-byte frame gives indices 0 to
            ' 1199.
            ReDim data.Data(jpegBuf.Length - 1)

            ' The bytes are copied out before jpegBuf.Free, so the queued data does not depend on
            ' the freed buffer.
            Buffer.BlockCopy(jpegBuf.Data, jpegBuf.Index, data.Data, 0, jpegBuf.Length)

            jpegBuf.Free()

            data.Index = 0
            data.Length = data.Data.Length

            m_Instance.QueueFrame(data)
        End If

    End Sub

    Private Sub UpdateSequenceNumber(ByVal v As VideoBuffer, ByVal f As VideoFrame)

        Dim seq As Int64 = v.SequenceNumber

        ' Zero means no packet seen yet. Example: last 10 and seq 14 gives 14 - 11 = 3 lost.
        ' A repeated or older number is not counted and does not become the last number.
        If m_LastSequenceNumber <> 0 Then
            Dim delta As Int64 = seq - (m_LastSequenceNumber + 1)
            ' Sequence numbers are 16-bit and wrap, so the difference is folded into
            ' -32768..32768: last 65535 and seq 1 give 1 - 65536 = -65535, plus 65536 = 1 lost
            ' (number 0).
            If delta < -32768 Then delta += 65536
            If delta > 32768 Then delta -= 65536
            If delta < 0 Then
                Return
            End If
            Dim diff As Int32 = CInt(delta)
            If diff > 0 Then
                ' Any positive gap both asks for a key frame and reports diff lost packets.
                m_Instance.DoNeedKeyFrame()
                m_Instance.PacketsLost(diff, True)
            End If
        End If
        ' After a wrap the raw 16-bit value is stored, so the next comparison again relies on the
        ' folding above.
        m_LastSequenceNumber = seq

    End Sub

    Public Overrides ReadOnly Property Label As String
        Get
            Return "VideoSink"
        End Get
    End Property

End Class
