''' <summary>
''' Sends through OMT. Video is UYVY, as both platforms' utils convert it; audio is planar float.
''' Timestamps come from an NDIClock in 100 ns units.
''' </summary>
Public Class OMTNetworkSend
    Inherits NetworkSendBase

    ''' <summary>
    ''' This is the same value NDISendBase uses for UYVY frames.
    ''' </summary>
    Private Const FOURCC_UYVY As Integer = &H59565955

    Private m_Send As libomtnet.OMTSend
    Private m_Clock As NDIClock

    Public Sub New(name As String, frameRate As Single)
        m_Send = New libomtnet.OMTSend(name)
        ' One clock built from the frame rate supplies both video and audio timestamps.
        m_Clock = New NDIClock(frameRate)
    End Sub

    Public Overrides Function Connections() As Integer
        Return m_Send.Connections
    End Function

    ''' <summary>
    ''' An unchanged image is not sent again.
    ''' </summary>
    Public Overrides Sub SendVideo(data As IntPtr, sz As Size, stride As Integer, timestamp As Long)
        If data = IntPtr.Zero Then Return
        Dim f As New libomtnet.OMTMediaFrame
        f.Type = libomtnet.OMTFrameType.Video
        f.Timestamp = timestamp
        f.Codec = FOURCC_UYVY
        f.Width = sz.Width
        f.Height = sz.Height
        f.Stride = stride
        f.Data = data
        ' This is the whole frame size: a 1920x1080 UYVY frame at stride 3840 gives 4,147,200
        ' bytes.
        f.DataLength = stride * sz.Height
        m_Send.Send(f)
    End Sub

    Public Overrides Sub SendAudio(data As IntPtr, sampleRate As Integer, channels As Integer, samples As Integer, timestamp As Long)
        Dim f As New libomtnet.OMTMediaFrame
        f.Type = libomtnet.OMTFrameType.Audio
        f.Timestamp = timestamp
        f.SampleRate = sampleRate
        f.Channels = channels
        f.SamplesPerChannel = samples
        f.Data = data
        ' The length is for planar float at 4 bytes per value: 1600 samples on 2 channels gives
        ' 12,800 bytes.
        f.DataLength = samples * channels * 4
        m_Send.Send(f)
    End Sub

    Public Overrides Function GenerateVideoTimestamp() As Long
        Return m_Clock.GetVideoTimestamp()
    End Function

    Public Overrides Function GenerateAudioTimestamp(sampleRate As Integer, samples As Integer) As Long
        Return m_Clock.GetAudioTimestamp(sampleRate, samples)
    End Function

    Protected Overrides Sub DisposeSender()
        ' The base Dispose guard makes sure this runs at most once.
        m_Send.Dispose()
    End Sub

End Class
