' Adapts the library's H264 packetizer and depacketizer to IceLink3Packetizer by subclassing each
' and exposing their protected DoProcessFrame and DoProcessSdpMediaDescription. SDP descriptions
' reach only the depacketizer. Depacketize runs a frame through the depacketizer, whose RaiseFrame
' override keeps the last buffer instead of passing the frame on. It then reads that buffer back
' from the same frame.
Imports VALMEBEX.IceLink

Friend Class IceLink3H264Packetizer
    Inherits IceLink3Packetizer

    Private m_Pack As H264Packetizer = New H264Packetizer
    Private m_Depack As H264Depacketizer = New H264Depacketizer

    Public Overrides Sub ProcessSdpMediaDescription(mediaDescription As VALMEBEX.IceLink.Sdp.MediaDescription, isOffer As Boolean, isLocalDescription As Boolean)
        m_Depack.ProcessSdpMediaDescription(mediaDescription, isOffer, isLocalDescription)
    End Sub
    Public Overrides Sub Packetize(frame As VALMEBEX.IceLink.VideoFrame, inputBuffer As VALMEBEX.IceLink.VideoBuffer)
        m_Pack.Packetize(frame, inputBuffer)
    End Sub

    Private Class H264Packetizer
        Inherits VALMEBEX.IceLink.H264.Packetizer

        Public Sub New()
        End Sub
        Public Sub Packetize(frame As VALMEBEX.IceLink.VideoFrame, inputBuffer As VALMEBEX.IceLink.VideoBuffer)
            DoProcessFrame(frame, inputBuffer)
        End Sub
    End Class

    Private Class H264Depacketizer
        Inherits VALMEBEX.IceLink.H264.Depacketizer

        Public Sub CustomDepacketize(frame As VALMEBEX.IceLink.VideoFrame, inputBuffer As VALMEBEX.IceLink.VideoBuffer)
            DoProcessFrame(frame, inputBuffer)
        End Sub
        Public Sub ProcessSdpMediaDescription(mediaDescription As VALMEBEX.IceLink.Sdp.MediaDescription, isOffer As Boolean, isLocalDescription As Boolean)
            DoProcessSdpMediaDescription(mediaDescription, isOffer, isLocalDescription)
        End Sub
        ''' <summary>
        ''' Replaces the base behaviour for raised frames: nothing is forwarded, and only LastBuffer
        ''' is kept for Depacketize to read.
        ''' </summary>
        Protected Overrides Sub RaiseFrame(frame As VideoFrame)
            If frame.LastBuffer IsNot Nothing Then frame.LastBuffer.Keep()
        End Sub

        Public Sub New()
            ' Set in the constructor so it holds from the first frame.
            MyBase.DelayDepacketizeOnPendingKeyFrame = False
        End Sub
    End Class

    Public Overrides Function Depacketize(frame As VALMEBEX.IceLink.VideoFrame, inputBuffer As VALMEBEX.IceLink.VideoBuffer) As DataBuffer
        If m_Depack IsNot Nothing Then
            m_Depack.CustomDepacketize(frame, inputBuffer)

            Dim lastBuf As VideoBuffer = frame.LastBuffer
            ' A buffer whose format is still packetized is not returned. Such frames, and a
            ' depacketizer already destroyed, yield Nothing.
            If lastBuf IsNot Nothing AndAlso Not lastBuf.Format.IsPacketized Then
                Return lastBuf.DataBuffer
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Both helpers are destroyed and released, after which Depacketize returns Nothing.
    ''' </summary>
    Public Overrides Sub Destroy()
        If m_Pack IsNot Nothing Then
            m_Pack.Destroy()
            m_Pack = Nothing
        End If
        If m_Depack IsNot Nothing Then
            m_Depack.Destroy()
            m_Depack = Nothing
        End If
    End Sub
End Class
