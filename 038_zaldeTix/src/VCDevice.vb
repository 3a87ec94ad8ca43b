''' <summary>
''' Represents a Device.  A device tells producers information about the consumer.  For instance,
''' the X264 Encoder might require hardware specific settings for compatibility reasons.  A
''' device is created for those reasons to inform the X264 encoder which hardware the user is using.
''' 
''' In addition, a device might define a bit rate or frame rate that it can support.  These settings are
''' not enforced so the user can override them if necessary.
''' </summary>
Public MustInherit Class VCDevice
    Inherits VCBase

    ''' <summary>
    ''' Defines if the hardware should use the dedicated video encoder
    ''' </summary>
    Private m_HWLowPowerEncoder As Boolean = True

    ''' <summary>
    ''' Only subclasses create devices.
    ''' </summary>
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Defaults to True. Per the class summary, this value is not enforced, so the user can
    ''' override it.
    ''' </summary>
    Public Property LowPowerEncoder() As Boolean
        Get
            Return m_HWLowPowerEncoder
        End Get
        Set(ByVal Value As Boolean)
            m_HWLowPowerEncoder = Value
        End Set
    End Property


End Class
