''' <summary>
''' A collection of audio samples.
''' </summary>
Public Class VCSample


    Public Samples() As Single
    Public Channels As Integer
    Public SampleRate As Integer
    Public SamplesPerChannel As Integer
    Public Timestamp As Long

    Public Sub New(ByVal iSamplesPerCh As Integer, ByVal sr As Integer, ByVal ch As Integer, ByVal ts As Long)
        ' Samples holds all channels in one array of iSamplesPerCh * ch values; for example, 1024
        ' samples per channel in stereo gives 2048 entries, indexes 0 to 2047.
        ReDim Samples(iSamplesPerCh * ch - 1)
        Timestamp = ts
        Channels = ch
        SamplesPerChannel = iSamplesPerCh
        SampleRate = sr
    End Sub

End Class
