''' <summary>
''' Media Foundation H.264 decoder on a device, with a default frame rate.
''' </summary>
Public Class VC264Decoder
    Inherits MFDecoder

    Public Sub New(ByVal dev As VCDevice, ByVal defFrameRate As Integer)
        MyBase.New(zaldeTix.MediaFoundation.MFMediaType.H264, dev, defFrameRate)
    End Sub
End Class
