' Encodes PCM audio given to Send into Opus, packetizes it into RTP and raises it as a frame,
' reporting sent packets and encoded samples to the owning IceLink3Instance. Codec and packetizer
' share the 48 kHz, two-channel config from OpusFormat. Start and stop resolve immediately because
' audio arrives only through Send.
Imports VALMEBEX.IceLink
Imports PhoenixLibrary

Friend Class OpusAudioSource
	Inherits AudioSource

	Private m_Codec As OpusCodec
	Private m_Config As AudioConfig
	Private m_Pack As OpusPacketizer
	Private m_Instance As IceLink3Instance

	Public Sub New(instance As IceLink3Instance)
		MyBase.New(OpusFormat.Create)

		m_Config = OpusFormat.CreateConfig()
		m_Codec = New OpusCodec(m_Config.ClockRate, m_Config.ChannelCount, 20)
		m_Codec.CreateEncoder()

		m_Pack = New OpusPacketizer(m_Config)
		m_Instance = instance
	End Sub

	Protected Overrides Sub DoDestroy()
		MyBase.DoDestroy()

		' After destruction both are Nothing, so Encode returns 0, Send returns False and
		' SetPacketLoss does nothing.
		If m_Codec IsNot Nothing Then
			m_Codec.Dispose()
			m_Codec = Nothing
		End If

		If m_Pack IsNot Nothing Then
			m_Pack.Destroy()
			m_Pack = Nothing
		End If
	End Sub

	Protected Overrides Function DoStart() As VALMEBEX.IceLink.Future(Of Object)
		Return PromiseBase(Of Object).ResolveNow()
	End Function

	Protected Overrides Function DoStop() As VALMEBEX.IceLink.Future(Of Object)
		Return PromiseBase(Of Object).ResolveNow
	End Function

	Public Overrides ReadOnly Property Label As String
		Get
			Return "AudioSource"
		End Get
	End Property

	Private Function Encode(audioFrame As VALMEBEX.IceLink.AudioFrame, inputBuffer As VALMEBEX.IceLink.AudioBuffer) As Integer
		If m_Codec IsNot Nothing Then
			' The count passed is the byte length divided by 4 and rounded; e.g. 3840 bytes gives
			' 960.
			Dim enc() As Byte = m_Codec.Encode(inputBuffer.DataBuffer.Data, CType(inputBuffer.DataBuffer.Length / 4, Integer))

			' The encoded bytes replace the PCM in the same buffer, so the packetizer sees Opus
			' data.
			inputBuffer.DataBuffer = VALMEBEX.IceLink.DataBuffer.Wrap(enc)

			If m_Pack IsNot Nothing Then
				m_Pack.Packetize(audioFrame, inputBuffer)

				Return enc.Length
			End If
		End If
		Return 0
	End Function

	Public Function Send(data As PhoenixLibrary.WebRTCData, systemTimestamp As Int64) As Boolean
		Dim audioFrame As VALMEBEX.IceLink.AudioFrame = New VALMEBEX.IceLink.AudioFrame(20)
		audioFrame.SystemTimestamp = systemTimestamp
		audioFrame.Timestamp = data.Timestamp
		audioFrame.SynchronizationSource = -1

		Dim inputBuffer As VALMEBEX.IceLink.AudioBuffer = New VALMEBEX.IceLink.AudioBuffer(VALMEBEX.IceLink.DataBuffer.Wrap(data.Data, data.Index, data.Length), OutputFormat)

		Dim size As Integer = Encode(audioFrame, inputBuffer)
		' Only a non-empty, packetized result is counted and raised; otherwise Send returns False.
		If size > 0 Then
			m_Instance.PacketsSent(audioFrame.LastBuffer.DataBuffers, False)
			m_Instance.SamplesEncoded(CInt(data.Length / 4), 48000, 0, False)
			RaiseFrame(audioFrame)
			Return True
		End If

		Return False
	End Function

	Public Sub SetPacketLoss(percent As Integer)
		If m_Codec IsNot Nothing Then
			m_Codec.SetPacketLoss(percent)
		End If
	End Sub
End Class
