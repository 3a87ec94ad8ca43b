' Wraps the library's VP8 packetizer and depacketizer behind the IceLink3Packetizer interface.
' Packetize hands frames straight to the packetizer. Depacketize feeds packets into the
' depacketizer and returns data only once the frame's last buffer is no longer packetized, that
' is, once a full frame has been assembled. Destroy releases both, after which Depacketize returns
' Nothing.
Imports VALMEBEX.IceLink

Public Class IceLink3VP8Packetizer
    Inherits IceLink3Packetizer

    Friend ReadOnly Property Depack() As Vp8.Depacketizer
    Get
        Return m_Depack
    End Get
    End Property

    Private m_Pack As New VP8Packetizer()
    Private WithEvents m_Depack As New VP8Depacketizer()

    Private Class VP8Packetizer
    Inherits Vp8.Packetizer
        Public Sub Packetize(frame As VideoFrame, inputBuffer As VideoBuffer)
            MyBase.DoProcessFrame(frame, inputBuffer)
        End Sub
    End Class

    Private Class VP8Depacketizer
    Inherits Vp8.Depacketizer
        Public Sub New()
            ' Lets depacketizing go ahead without holding output back while a key frame is
            ' pending.
            Me.DelayDepacketizeOnPendingKeyFrame = False
        End Sub

        Public Sub CustomDepacketize(frame As VideoFrame, inputBuffer As VideoBuffer)
            MyBase.DoProcessFrame(frame, inputBuffer)
        End Sub

        ''' <summary>
        ''' Passes nothing downstream and only calls Keep on the last buffer; Depacketize then reads
        ''' that buffer from the frame directly.
        ''' </summary>
        Protected Overrides Sub RaiseFrame(frame As VideoFrame)
            If frame.LastBuffer IsNot Nothing Then
                frame.LastBuffer.Keep()
            End If
        End Sub
    End Class

    Public Overrides Sub Packetize(frame As VideoFrame, inputBuffer As VideoBuffer)
        ' m_Pack is Nothing after Destroy, so Packetize must not be called after that.
        m_Pack.Packetize(frame, inputBuffer)
    End Sub

    Public Sub New()

    End Sub

    Public Overrides Function Depacketize(frame As VideoFrame, inputBuffer As VideoBuffer) As VALMEBEX.IceLink.DataBuffer
        If (m_Depack IsNot Nothing) Then
            m_Depack.CustomDepacketize(frame, inputBuffer)

            Dim buf As VideoBuffer = frame.LastBuffer
            If buf IsNot Nothing AndAlso Not buf.Format.IsPacketized Then
                Dim ret As VALMEBEX.IceLink.DataBuffer = buf.DataBuffer


                Return ret
            End If
        End If

        Return Nothing
    End Function

    Public Overrides Sub Destroy()
        If (m_Pack IsNot Nothing) Then
            m_Pack.Destroy()
            m_Pack = Nothing
        End If

        If (m_Depack IsNot Nothing) Then
            m_Depack.Destroy()
            m_Depack = Nothing
        End If
    End Sub

End Class
