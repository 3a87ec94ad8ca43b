''' <summary>
''' Media Foundation decoder fixed to AV1, passing the device and default frame rate through.
''' </summary>
Public Class VCAV1Decoder
    Inherits zaldeTix.MFDecoder
    Public Sub New(dev As VCDevice, defFrameRate As Integer)
        MyBase.New(MediaFoundation.MFMediaType.AV1, dev, defFrameRate)
    End Sub


End Class
