''' <summary>
''' Represents an Audio Encoder.  This class defines the WriteSamples() and ReadSamples() call which is
''' common across all Audio Encoders.
''' </summary>
Public MustInherit Class VCAudioEncoderBase
    Inherits VCBase

    ''' <summary>
    ''' Takes raw samples; ReadSamples returns the encoded data.
    ''' </summary>
    Public MustOverride Function WriteSamples(ByVal s As VCSample) As Boolean
    Public MustOverride Function ReadSamples() As VCData

    Protected Sub New()

    End Sub
End Class
