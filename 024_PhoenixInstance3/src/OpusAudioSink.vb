' Receives Opus RTP audio and queues it on the owning IceLink3Instance. Each frame first goes
' through sequence tracking, which reports loss and queues one empty entry (timestamp 0, no data)
' for each missing packet. The received packets are then counted, the library depacketizer fills
' the frame's last buffer, and its pieces are joined into one array and queued with the frame
' timestamp. Local SDP gets Opus format parameters for in-band FEC, 48 kHz playback and stereo.
Imports VALMEBEX.IceLink
Imports PhoenixLibrary
Imports System.IO

Friend Class OpusAudioSink
	Inherits AudioSink

	Private m_Instance As IceLink3Instance
	Private m_Config As AudioConfig
	Private m_LastSequenceNumber As Int64 = 0

	Private m_Depack As OpusDepacketizer

	Public Sub New(i As IceLink3Instance)
		MyBase.New(OpusFormat.Create())

		m_Instance = i
		m_Config = OpusFormat.CreateConfig()
		m_Depack = New OpusDepacketizer(m_Config)
	End Sub

	Protected Overrides Sub DoDestroy()
		If m_Depack IsNot Nothing Then
			m_Depack.Destroy()
		End If
	End Sub

	Private Sub UpdateSequenceNumber(f As AudioBuffer)
		Dim ssn As Int64 = f.SequenceNumber

		' Zero means nothing has been received yet, so the first packet is never counted as a gap.
		If m_LastSequenceNumber <> 0 Then
			' E.g. last 100 and now 104 gives 3 lost. Duplicate or older packets give diff <= 0,
			' so they are not counted and do not become the last number.
			Dim diff As Integer = CType(ssn - (m_LastSequenceNumber + 1), Integer)
			If diff > 0 Then
				m_Instance.PacketsLost(diff, False)

				' One placeholder is queued per lost packet, ahead of this packet's own data,
				' because DoProcessFrame runs this step first.
				For i As Integer = 1 To diff
					QueueSampleInternal(0, Nothing)
				Next
			End If
		End If

		If m_LastSequenceNumber = 0 OrElse ssn > m_LastSequenceNumber Then
			m_LastSequenceNumber = ssn
		End If
	End Sub

	Private Sub QueueSampleInternal(timestamp As Int64, data As Byte())
		Dim d As PhoenixLibrary.WebRTCData = New PhoenixLibrary.WebRTCData()
		d.Timestamp = timestamp
		d.Data = data
		d.Index = 0

		' With no data, Data stays Nothing and Length is left unset, which is how a lost packet is
		' queued.
		If data IsNot Nothing Then
			d.Length = data.Length
		End If

		m_Instance.QueueSamples(d)
	End Sub

	Protected Overrides Function DoProcessSdpMediaDescription(mediaDescription As VALMEBEX.IceLink.Sdp.MediaDescription, isOffer As Boolean, isLocalDescription As Boolean) As VALMEBEX.IceLink.Error
		If isLocalDescription = True Then
			Dim index As Integer = 0
			Dim attribute As VALMEBEX.IceLink.Sdp.Rtp.MapAttribute = mediaDescription.GetRtpMapAttribute(InputFormat.Name, InputFormat.ClockRate, InputFormat.Parameters, index)

			If attribute IsNot Nothing Then

				Dim formatParameters As VALMEBEX.IceLink.Sdp.FormatParametersAttribute = mediaDescription.GetFormatParametersAttribute(attribute.PayloadType)

				' If the payload type has no fmtp line, a new one is placed right after the rtpmap
				' at the reported index; an existing one is updated in place.
				If formatParameters Is Nothing Then
					formatParameters = New VALMEBEX.IceLink.Sdp.FormatParametersAttribute(attribute.PayloadType)
					mediaDescription.InsertMediaAttribute(formatParameters, index + 1)
				End If

				formatParameters.SetFormatSpecificParameter("useinbandfec", "1")
				formatParameters.SetFormatSpecificParameter("maxplaybackrate", "48000")
				formatParameters.SetFormatSpecificParameter("stereo", "1")
			End If

		End If

		Return Nothing
	End Function

	Private Function Depacketize(audioFrame As VALMEBEX.IceLink.AudioFrame, inputBuffer As VALMEBEX.IceLink.AudioBuffer) As Byte()
		Dim data As Byte()
		If m_Depack IsNot Nothing Then
			'Depacketize into an audio buffer
			m_Depack.Depacketize(audioFrame, inputBuffer)

			'Get the data from the audio frame
			Using ms As New System.IO.MemoryStream
				' The depacketizer leaves its output in audioFrame.LastBuffer, possibly split over
				' several DataBuffers; each slice is appended in order.
				For Each db As DataBuffer In audioFrame.LastBuffer.DataBuffers
					ms.Write(db.Data, db.Index, db.Length)
				Next

				data = ms.ToArray
			End Using
		Else
			Return Nothing
		End If

		Return data
	End Function

	Protected Overrides Sub DoProcessFrame(frame As AudioFrame, inputBuffer As AudioBuffer)
		UpdateSequenceNumber(inputBuffer)

		m_Instance.PacketsRecieved(inputBuffer.DataBuffers, False)

		Dim data As Byte() = Depacketize(frame, inputBuffer)
		If data IsNot Nothing Then
			QueueSampleInternal(frame.Timestamp, data)
		End If
	End Sub


	Public Overrides ReadOnly Property Label As String
		Get
			Return "AudioSink"
		End Get
	End Property
End Class
