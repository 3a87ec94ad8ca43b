''' <summary>
''' Represents an Audio Decoder.  This class defines the WriteSamples() and ReadSamples() call which is
''' common across all Audio Decoders
''' </summary>
Public MustInherit Class VCAudioDecoderBase
    Inherits VCBase

    ''' <summary>
    ''' Compressed input comes either as a VCData or as a pointer, offset, length and timestamp.
    ''' </summary>
    Public MustOverride Function WriteSamples(ByVal d As VCData) As Boolean
    Public MustOverride Function WriteSamples(ByVal p As System.IntPtr, ByVal offset As Integer, ByVal len As Integer, ByVal pts As Long) As Boolean
    ''' <summary>
    ''' Decoded audio is returned as a VCSample.
    ''' </summary>
    Public MustOverride Function ReadSamples() As VCSample

    Protected Sub New()

    End Sub
End Class
