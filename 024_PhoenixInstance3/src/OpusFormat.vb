' Supplies the Opus format (48000 Hz, 2 channels, packetized) and a matching config, so sink,
' source and codec agree.
Imports VALMEBEX.IceLink
Imports PhoenixLibrary

Friend Class OpusFormat

	Public Shared Function Create() As AudioFormat
		Dim format As AudioFormat = New AudioFormat("opus", 48000, 2)
		format.IsPacketized = True
		Return format
	End Function

	Public Shared Function CreateConfig() As AudioConfig
		Return New AudioConfig(48000, 2)
	End Function

End Class
