' Exposes the protected frame processing of the base Opus packetizer through a public Packetize
' method.
Imports VALMEBEX.IceLink

Friend Class OpusPacketizer
    Inherits VALMEBEX.IceLink.Opus.Packetizer

    Public Sub New(c As AudioConfig)
        MyBase.New(c)
    End Sub

    Public Sub Packetize(audioFrame As AudioFrame, inputBuffer As AudioBuffer)
        MyBase.DoProcessFrame(audioFrame, inputBuffer)
    End Sub

End Class
