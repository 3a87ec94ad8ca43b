''' <summary>
''' Represents a Video Encoder.  This class defines the Initialize function, which must be overridden by
''' inherited classes and is a common function across all Video Encoders.
''' </summary>
Public MustInherit Class VCVideoEncoderBase
    Inherits VCVideoCodecBase


    ''' <summary>
    ''' Asks the encoder for a new empty frame of video that the application should fill with data
    ''' and then pass into WriteFrame().  An application using this method will be efficient with
    ''' memory, for unnecessary buffers will not be allocated.  Many implementations of this class
    ''' will do their encode on the GPU, so the buffer that is returned here would be an IDirect3DTexture.
    ''' The frame that is returned will automatically be put back in the pool for re-use after the encode
    ''' is performed, so the application should NOT release the frame.
    ''' </summary>
    ''' <seealso cref="zaldeTix.VCVideoCodecBase.WriteFrame(zaldeTix.VCFrame)"></seealso>
    Public MustOverride Function GetFrame() As VCFrame


    ''' <summary>
    ''' Initializes the encoder.  Set the size, framerate, bitrate, interlace, advanced settings, etc.
    ''' </summary>
    Public MustOverride Sub Initialize(ByVal v As VCVideoProfile)


    ''' <summary>
    ''' Does nothing by default; encoders that can force a key frame override it.
    ''' </summary>
    Public Overridable Sub ForceKeyFrame()
    End Sub
    ''' <summary>
    ''' Only subclasses create encoders.
    ''' </summary>
    Protected Sub New()

    End Sub

End Class
