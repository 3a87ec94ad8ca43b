''' <summary>
''' ZoomDataEventArgs adds a raw buffer pointer and its byte length to the user id held by
''' ZoomMeetingEventArgs. ZoomAudioEventArgs builds on that and adds a sample rate and a channel
''' count. The pointer is only stored here, so reading the buffer is left to the handler.
''' </summary>
Public Class ZoomDataEventArgs

    Inherits ZoomMeetingEventArgs

    Private m_Data As IntPtr
    Private m_DataLength As Integer

    Public Sub New(ByVal uID As UInteger, ByVal p As IntPtr, ByVal dataLen As Integer)
        MyBase.New(uID)
        m_Data = p
        m_DataLength = dataLen
    End Sub

    Public ReadOnly Property Data() As IntPtr
        Get
            Return m_Data
        End Get
    End Property

    Public ReadOnly Property DataLength() As Integer
        Get
            Return m_DataLength
        End Get
    End Property

End Class

''' <summary>
''' The server callback fills rate and channels from the same native fields that carry width and
''' height for video.
''' </summary>
Public Class ZoomAudioEventArgs

    Inherits ZoomDataEventArgs

    Private m_SampleRate As Integer
    Private m_Channels As Integer

    Public Sub New(ByVal uID As UInteger, ByVal p As IntPtr, ByVal dataLen As Integer, ByVal sampleRate As Integer, ByVal channels As Integer)
        MyBase.New(uID, p, dataLen)
        m_SampleRate = sampleRate
        m_Channels = channels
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

End Class
