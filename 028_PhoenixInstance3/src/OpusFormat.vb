' Builds the 48 kHz stereo Opus format, flagged as packetized, and its matching audio
' configuration.
Imports VALMEBEX.IceLink

Friend Class OpusFormat
    Public Shared Function Create() As AudioFormat
        Dim format As New AudioFormat("opus", 48000, 2)
        format.IsPacketized = True

        Return format
    End Function

    Public Shared Function CreateConfig() As AudioConfig

        Return New AudioConfig(48000, 2)
    End Function
End Class
