''' <summary>
''' Settings bag for StreamEncoder.Initialize, which checks codecs, sample rate, size and channels
''' and may raise both bandwidth fields to their minimums.
''' </summary>
Public Class TSFormat
    Public VideoCodec As TSCodec
    Public Size As VCSize
    Public FrameRate As Integer
    Public VideoBandwidth As Integer
    Public VideoProfile As Integer
    Public AudioCodec As TSCodec
    Public SampleRate As Integer
    Public Channels As Integer
    Public AudioBandwidth As Integer
    Public KeyFrameInterval As Integer
    Public AudioSeparateTracks As Boolean
    Public Flags As TSFormatFlags

    Public Sub New()

    End Sub
End Class
