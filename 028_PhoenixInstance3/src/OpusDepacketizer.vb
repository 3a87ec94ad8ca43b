' Exposes the protected frame processing of the base Opus depacketizer through a public
' Depacketize method.
Imports VALMEBEX.IceLink

Friend Class OpusDepacketizer
    Inherits VALMEBEX.IceLink.Opus.Depacketizer

    Public Sub New(c As AudioConfig)
        MyBase.New(c)
    End Sub

    Public Sub Depacketize(audioFrame As AudioFrame, audioBuffer As AudioBuffer)
        MyBase.DoProcessFrame(audioFrame, audioBuffer)
    End Sub
End Class
