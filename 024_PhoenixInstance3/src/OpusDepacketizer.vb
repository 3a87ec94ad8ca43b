' Exposes the library Opus depacketizer's protected DoProcessFrame as Depacketize, so
' OpusAudioSink can depacketize frames directly.
Imports VALMEBEX.IceLink
Imports PhoenixLibrary

Friend Class OpusDepacketizer
	Inherits Opus.Depacketizer

	Public Sub New(c As AudioConfig)
		MyBase.New(c)
	End Sub

	Public Sub Depacketize(audioFrame As VALMEBEX.IceLink.AudioFrame, audioBuffer As VALMEBEX.IceLink.AudioBuffer)
		MyBase.DoProcessFrame(audioFrame, audioBuffer)
	End Sub
End Class
