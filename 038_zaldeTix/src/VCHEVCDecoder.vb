''' <summary>
''' Binds the generic decoder and encoder base classes to the HEVC media type, passing the device,
''' and for the decoder a default frame rate, straight through.
''' </summary>
Public Class VCHEVCDecoder

    Inherits MFDecoder

    Public Sub New(dev As VCDevice, defFrameRate As Integer)
        MyBase.New(zaldeTix.MediaFoundation.MFMediaType.HEVC, dev, defFrameRate)
    End Sub

End Class

Public Class VCHEVCEncoder

    Inherits MFEncoder

    Public Sub New(dev As VCDevice)
        MyBase.New(zaldeTix.MediaFoundation.MFMediaType.HEVC, dev)
    End Sub

End Class
