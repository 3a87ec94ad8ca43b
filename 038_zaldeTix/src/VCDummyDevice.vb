''' <summary>
''' Represents a Dummy Device.  This device is not to be used.  It acts as a place holder in situations
''' where you either need or want.
''' </summary>
Public Class VCDummyDevice
    Inherits VCDevice

    ''' <summary>
    ''' Keeps the VCDevice defaults, so LowPowerEncoder starts True.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
