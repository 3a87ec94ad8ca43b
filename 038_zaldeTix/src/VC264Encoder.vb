''' <summary>
''' Media Foundation H.264 encoder bound to the given device.
''' </summary>
Public Class VC264Encoder
    Inherits MFEncoder

    Public Sub New(ByVal dev As VCDevice)
        MyBase.New(zaldeTix.MediaFoundation.MFMediaType.H264, dev)
    End Sub
End Class
