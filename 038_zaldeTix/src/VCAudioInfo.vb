''' <summary>
''' Describes an audio stream. Its index goes to VCInfo with the Audio frame type, and the sample
''' rate, channel count and sample format are stored once at construction. They are exposed only as
''' read-only properties, so an instance does not change after creation.
''' </summary>
Public Class VCAudioInfo
    Inherits VCInfo

    Private m_SampleRate As Integer
    Private m_Channels As Integer
    Private m_SampleFormat As VCAudioFormat
    Public Sub New(ByVal streamIndex As Integer, ByVal sr As Integer, ByVal ch As Integer, ByVal fmt As VCAudioFormat)
        MyBase.New(VCFrameType.Audio, streamIndex)
        m_SampleRate = sr
        m_Channels = ch
        m_SampleFormat = fmt
    End Sub
    Public ReadOnly Property SampleRate() As Integer
        Get
            Return m_SampleRate
        End Get

    End Property
    Public ReadOnly Property Channels() As Integer
        Get
            Return m_Channels
        End Get
    End Property
    Public ReadOnly Property Format() As VCAudioFormat
        Get
            Return m_SampleFormat
        End Get

    End Property
End Class
