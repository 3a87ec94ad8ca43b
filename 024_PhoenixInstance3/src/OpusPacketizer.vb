' Exposes the library Opus packetizer's protected DoProcessFrame as Packetize, hiding any base
' Packetize, for direct calls from OpusAudioSource.
Imports VALMEBEX.IceLink
Imports PhoenixLibrary

Friend Class OpusPacketizer
	Inherits Opus.Packetizer

	Public Sub New(c As AudioConfig)
		MyBase.New(c)
	End Sub

	Public Shadows Sub Packetize(audioFrame As VALMEBEX.IceLink.AudioFrame, inputBuffer As VALMEBEX.IceLink.AudioBuffer)
		MyBase.DoProcessFrame(audioFrame, inputBuffer)
	End Sub
End Class
