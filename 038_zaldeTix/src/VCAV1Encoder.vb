''' <summary>
''' Media Foundation encoder fixed to the AV1 media type for the given device.
''' </summary>
Public Class VCAV1Encoder
    Inherits zaldeTix.MFEncoder
    Public Sub New(dev As VCDevice)
        MyBase.New(MediaFoundation.MFMediaType.AV1, dev)
    End Sub
End Class
