''' <summary>
''' One input or output of a device: connectors, formats, and the stream that moves its frames.
''' </summary>
Public MustInherit Class AVChannel
    Implements IDisposable

    ''' <summary>
    ''' Set once by the constructor and returned by Device; the base Dispose never touches it.
    ''' </summary>
    Protected m_Device As AVDevice
    ''' <summary>
    ''' Guards Dispose so DisposeInternal runs at most once, however many times Dispose is called;
    ''' subclasses release their resources in DisposeInternal.
    ''' </summary>
    Private m_Disposed As Boolean

    Protected Sub New(device As AVDevice)
        m_Device = device
    End Sub

    Public ReadOnly Property Device As AVDevice
        Get
            Return m_Device
        End Get
    End Property

    Public MustOverride ReadOnly Property Name As String
    Public MustOverride Function CreateStream() As AVStream
    Public MustOverride Function GetVideoFormat() As AVVideoFormat
    Public MustOverride Sub SetVideoFormat(fmt As AVVideoFormat)
    Public MustOverride Function GetAudioFormat() As AVAudioFormat
    Public MustOverride Function GetVideoConnector() As AVVideoConnector
    Public MustOverride Function GetAudioConnector() As AVAudioConnector
    Public MustOverride Function GetSupportedVideoConnectors() As AVVideoConnector()
    Public MustOverride Function GetSupportedAudioConnectors() As AVAudioConnector()

    ''' <summary>
    ''' These setters do nothing by default, so a plug-in overrides only those its hardware
    ''' supports, and the call alone does not tell a host whether it took effect.
    ''' </summary>
    Public Overridable Sub SetVideoConnector(av As AVVideoConnector)
    End Sub

    Public Overridable Sub SetAudioConnector(av As AVAudioConnector)
    End Sub

    Public Overridable Sub SetFlags(flags As AVFlags)
    End Sub

    ''' <summary>
    ''' True when the host may poll HasFormatChanged.
    ''' </summary>
    Public Overridable ReadOnly Property ChangeDetection As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property SignalDetect As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property SupportsAlphaChannel As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property SupportsConvert8To10Bit As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The base leaves newFormat as passed and returns False, matching the False from
    ''' ChangeDetection; a subclass overrides both together.
    ''' </summary>
    Public Overridable Function HasFormatChanged(ByRef newFormat As AVVideoFormat) As Boolean
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Disposed Then Return
        m_Disposed = True
        DisposeInternal()
    End Sub

    Protected Overridable Sub DisposeInternal()
    End Sub
End Class
