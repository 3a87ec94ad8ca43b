' Sends encoded video frames from the application into IceLink. Send wraps a WebRTCData payload in
' a VideoBuffer that uses an unpacketized copy of the output format. The instance's packetizer
' then splits it into RTP packets on a new VideoFrame. If packetizing produced a buffer, the frame
' is raised, and the sent packets plus one encoded frame are reported. Start and stop complete
' immediately.
Imports VALMEBEX.IceLink

Class DirectVideoSource
    Inherits VideoSource

    Private m_Codec As IceLink3Packetizer
    Private m_Instance As IceLink3Instance
    Private m_EncodedVideoFormat As VALMEBEX.IceLink.VideoFormat

    Public Sub New(ByVal instance As IceLink3Instance)
        MyBase.New(instance.CreateVideoFormat())
        m_Codec = instance.CreateVideoPacketizer()
        m_Instance = instance
        ' Only the clone is marked unpacketized, so OutputFormat keeps describing the RTP side
        ' while the copy describes the raw encoded input.
        m_EncodedVideoFormat = Me.OutputFormat.Clone()
        m_EncodedVideoFormat.IsPacketized = False
    End Sub

    Protected Overrides Function DoStart() As VALMEBEX.IceLink.Future(Of Object)
        Return PromiseBase(Of Object).ResolveNow()
    End Function

    Protected Overrides Function DoStop() As VALMEBEX.IceLink.Future(Of Object)
        Return PromiseBase(Of Object).ResolveNow()
    End Function

    Protected Overrides Sub DoDestroy()
        m_Codec.Destroy()
    End Sub

    Public Overrides ReadOnly Property Label As String
        Get
            Return "VideoSource"
        End Get
    End Property

    Public Sub Send(ByVal data As PhoenixLibrary.WebRTCData, ByVal sz As System.Drawing.Size)
        ' Wrap over data.Index and data.Length takes only that slice of the array.
        Dim vb As New VideoBuffer(sz.Width, sz.Height, VALMEBEX.IceLink.DataBuffer.Wrap(data.Data, data.Index, data.Length), m_EncodedVideoFormat)
        Dim vf As New VideoFrame()
        vf.RtpTimestamp = data.Timestamp
        vf.Timestamp = data.Timestamp
        vf.SynchronizationSource = -1

        m_Codec.Packetize(vf, vb)

        ' No LastBuffer means the packetizer produced nothing, so no frame is raised and nothing
        ' is counted.
        If vf.LastBuffer IsNot Nothing Then
            Me.RaiseFrame(vf)
            m_Instance.PacketsSent(vf.LastBuffer.DataBuffers, True)
            m_Instance.SamplesEncoded(1, sz.Width, sz.Height, True)
        End If

    End Sub

End Class
