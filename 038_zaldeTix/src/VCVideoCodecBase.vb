''' <summary>
''' Represents a Video Codec.  This class defines the WriteFrame() and ReadFrame() calls that are common
''' across all Video Codecs.
''' </summary>
Public MustInherit Class VCVideoCodecBase
    Inherits VCBase

    ''' <summary>
    ''' Encodes a frame
    ''' </summary>
    ''' <returns>True if successful</returns>
    Public MustOverride Function WriteFrame(ByVal f As VCFrame) As Boolean

    ''' <summary>
    ''' Decodes a frame
    ''' </summary>
    ''' <param name="f">When the function is complete, f contains a pointer to the decoded frame</param>
    ''' <returns>True if successful</returns>
    Public MustOverride Function ReadFrame(ByRef f As VCFrame) As Boolean

    ''' <summary>
    ''' Only subclasses create codecs. The WriteFrame and ReadFrame results report success as True.
    ''' </summary>
    Protected Sub New()

    End Sub

End Class
