''' <summary>
''' Represents a Video Decoder.  This class defines the CreateFrame function, which is a common function
''' across all Video Decoders.
''' </summary>
Public MustInherit Class VCVideoDecoderBase
    Inherits VCVideoCodecBase


    ''' <summary>
    ''' Asks the decoder for a frame of a specified buffer size.  An application using this method will be efficient with 
    ''' memory, for it will not allocate new buffers to use.
    ''' </summary>
    ''' <param name="len">Size of the underlying buffer</param>
    Public MustOverride Function CreateFrame(ByVal len As Integer) As VCFrame


    ''' <summary>
    ''' Only subclasses create decoders.
    ''' </summary>
    Protected Sub New()

    End Sub

End Class
