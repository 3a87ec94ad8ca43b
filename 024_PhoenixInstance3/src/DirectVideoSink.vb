' Receives RTP video from the IceLink pipeline and hands complete frames to the owning
' IceLink3Instance. For each frame it records the synchronization source and checks the sequence
' number for gaps, which reports loss and requests a key frame. It then reports the received
' packets and runs them through the instance's video packetizer; when that yields a buffer, the
' bytes are copied out and queued. The sink also raises PLI and REMB control frames on request and
' adds goog-remb feedback to local SDP.
Imports VALMEBEX.IceLink
Imports PhoenixLibrary
Friend Class DirectVideoSink
	Inherits VideoSink

	Private m_Instance As IceLink3Instance
	Private m_Codec As IceLink3Packetizer
	''' <summary>
	''' Zero means no packet has been seen yet, so the first packet only sets this value.
	''' </summary>
	Private m_LastSequenceNumber As Int64 = 0

	Public Sub New(i As IceLink3Instance)
		MyBase.New(i.CreateVideoFormat)

		m_Instance = i
		m_Codec = i.CreateVideoPacketizer()
	End Sub

	Protected Overrides Sub DoDestroy()
		If m_Codec IsNot Nothing Then
			m_Codec.Destroy()
			m_Codec = Nothing
		End If
	End Sub

	Protected Overrides Function DoProcessSdpMediaDescription(mediaDescription As VALMEBEX.IceLink.Sdp.MediaDescription, isOffer As Boolean, isLocalDescription As Boolean) As VALMEBEX.IceLink.Error
		m_Codec.ProcessSdpMediaDescription(mediaDescription, isOffer, isLocalDescription)

		If isLocalDescription Then
			Dim idx As Integer = -1
			Dim ra As VALMEBEX.IceLink.Sdp.Rtp.MapAttribute = mediaDescription.GetRtpMapAttribute(InputFormat.Name, InputFormat.ClockRate, InputFormat.Parameters, idx)
			' The feedback line goes at idx + 1, right after the position GetRtpMapAttribute
			' reports for the rtpmap, and uses the same payload type.
			mediaDescription.InsertMediaAttribute(New VALMEBEX.IceLink.Sdp.Rtcp.FeedbackAttribute(ra.PayloadType, "goog-remb"), idx + 1)
		End If

		Return Nothing
	End Function

	Protected Overrides Sub DoProcessFrame(frame As VideoFrame, inputBuffer As VideoBuffer)
		ProcessFrameInternal(frame, inputBuffer)
	End Sub

	Private m_SSRC As Int64 = 0
	Public ReadOnly Property SSRC As Int64
		Get
			Return m_SSRC
		End Get
	End Property

	Private Sub ProcessFrameInternal(frame As VideoFrame, inputBuffer As VideoBuffer)
		m_SSRC = frame.SynchronizationSource
		UpdateSequenceNumber(inputBuffer, frame)

		' This runs after UpdateSequenceNumber, so a gap in this frame has already called
		' DoNeedKeyFrame.
		m_Instance.SendPLIIfNeeded()

		m_Instance.PacketsRecieved(inputBuffer.DataBuffers, True)
		Dim data As DataBuffer = m_Codec.Depacketize(frame, inputBuffer)
		If data IsNot Nothing Then
			Dim wrd As New WebRTCData
			wrd.Timestamp = frame.Timestamp
			wrd.Data = New Byte(data.Length - 1) {}
			' The copy is made before data.Free(), so the queued bytes do not depend on the freed
			' buffer.
			Buffer.BlockCopy(data.Data, data.Index, wrd.Data, 0, data.Length)
			data.Free()
			wrd.Index = 0
			wrd.Length = wrd.Data.Length
			m_Instance.QueueFrame(wrd)
		End If
	End Sub

	Public Sub SendPLI()
		Me.RaiseControlFrame(New VALMEBEX.IceLink.PliControlFrame())
	End Sub

	Public Sub SendREMB(bitrate As Int64)
		' Uses the SSRC of the most recently received frame; before any frame arrives it is 0.
		Dim f As VALMEBEX.IceLink.MediaControlFrame = New VALMEBEX.IceLink.RembControlFrame(bitrate, New Int64() {SSRC})
		Me.RaiseControlFrame(f)
	End Sub

	Private Sub UpdateSequenceNumber(v As VideoBuffer, f As VideoFrame)
		Dim ssn As Int64 = v.SequenceNumber

		If m_LastSequenceNumber <> 0 Then
			' A duplicate or reordered packet is not counted as loss and does not move the
			' last sequence number back; only a forward gap requests a key frame.
			If ssn <= m_LastSequenceNumber Then
				Return
			End If
			' E.g. last 100 and now 103 gives diff 2: two packets are reported lost and a key
			' frame is requested.
			Dim diff As Integer = CType(ssn - (m_LastSequenceNumber + 1), Integer)
			If diff > 0 Then
				m_Instance.DoNeedKeyFrame()
				m_Instance.PacketsLost(diff, True)
			End If
		End If

		m_LastSequenceNumber = ssn
	End Sub

	Public Overrides ReadOnly Property Label As String
		Get
			Return "VideoSink"
		End Get
	End Property
End Class
