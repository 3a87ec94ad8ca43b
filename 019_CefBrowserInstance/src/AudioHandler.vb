''' <summary>
''' Passes the page's audio on as AudioReady, with the format given when the stream started.
''' </summary>
Public Class AudioHandler
    Implements IAudioHandler

    Public Event AudioReady(sender As Object, e As AudioStreamEventArgs)

    Private m_SampleRate As Integer
    Private m_Channels As Integer

    Public Sub OnAudioStreamStarted(chromiumWebBrowser As IWebBrowser, browser As IBrowser, sampleRate As Integer, channels As Integer) Implements IAudioHandler.OnAudioStreamStarted
        m_SampleRate = sampleRate
        m_Channels = channels
    End Sub

    Public Sub OnAudioStreamPacket(chromiumWebBrowser As IWebBrowser, browser As IBrowser, data As IntPtr, noOfFrames As Integer, pts As Long) Implements IAudioHandler.OnAudioStreamPacket
        Dim e As New AudioStreamEventArgs
        e.Data = data
        e.Frames = noOfFrames
        e.Channels = m_Channels
        e.SampleRate = m_SampleRate
        e.Pts = pts
        RaiseEvent AudioReady(Me, e)
    End Sub

End Class

''' <summary>
''' Data points to one array of Single samples per channel, Frames samples each; it is valid only
''' during the event.
''' </summary>
Public Class AudioStreamEventArgs
    Inherits EventArgs
    Public Data As IntPtr
    Public Frames As Integer
    Public Channels As Integer
    Public SampleRate As Integer
    Public Pts As Long
End Class
