' Receives Opus audio from IceLink and queues each depacketized payload on the IceLink3Instance.
' For each packet, DoProcessFrame first checks the sequence number. A gap is reported as lost
' audio, with one empty sample queued per missing packet. It then reports receive statistics,
' depacketizes, and queues the joined payload bytes with the frame timestamp. When the local SDP
' is built, it sets useinbandfec=1 for the Opus format.
Imports VALMEBEX.IceLink
Imports PhoenixLibrary

Class OpusAudioSink
    Inherits AudioSink

    Private m_Instance As IceLink3Instance
    Private m_Config As AudioConfig
    ''' <summary>
    ''' Last sequence number accepted; 0 means no packet seen yet.
    ''' </summary>
    Private m_LastSequenceNumber As Int64 = 0
    Private m_Depack As OpusDepacketizer

    Public Sub New(ByVal i As IceLink3Instance)
        MyBase.New(OpusFormat.Create())
        m_Instance = i
        m_Config = OpusFormat.CreateConfig()

        m_Depack = New OpusDepacketizer(m_Config)
    End Sub

    Protected Overrides Sub DoDestroy()
        If m_Depack IsNot Nothing Then
            m_Depack.Destroy()
        End If
    End Sub

    Private Sub UpdateSequenceNumber(ByVal f As AudioBuffer)

        Dim ssrc As Int64 = f.SequenceNumber

        If m_LastSequenceNumber <> 0 Then
            ' No Math.Abs here, so reordered or repeated packets give diff of 0 or less, are
            ' not counted and do not become the last number. Example: last 50 and seq 53 gives
            ' 2 lost.
            Dim diff As Int32 = CInt(ssrc - (m_LastSequenceNumber + 1))
            If diff > 0 Then
                m_Instance.PacketsLost(diff, False)
                ' Each missing packet becomes a placeholder with timestamp 0 and no data, so the
                ' queue keeps one entry per packet.
                For i As Integer = 1 To diff
                    QueueSampleInternal(0, Nothing)
                Next
            End If

        End If
        If m_LastSequenceNumber = 0 OrElse ssrc > m_LastSequenceNumber Then
            m_LastSequenceNumber = ssrc
        End If

    End Sub

    Private Sub QueueSampleInternal(timestamp As Int64, data As Byte())
        Dim a As New PhoenixLibrary.WebRTCData
        a.Timestamp = timestamp
        a.Data = data
        a.Index = 0
        ' Length is set only when there is data; placeholders leave it untouched.
        If (data IsNot Nothing) Then
            a.Length = data.Length
        End If

        m_Instance.QueueSamples(a)
    End Sub

#Region "Overloads"

    Protected Overrides Function DoProcessSdpMediaDescription(ByVal mediaDescription As VALMEBEX.IceLink.Sdp.MediaDescription, ByVal isOffer As Boolean, ByVal isLocalDescription As Boolean) As VALMEBEX.IceLink.Error
        If isLocalDescription = True Then

            Dim offset As Integer = 0
            ' offset receives the rtpmap line position, so a newly created fmtp line is inserted
            ' right after it.
            Dim attribute As Sdp.Rtp.MapAttribute = mediaDescription.GetRtpMapAttribute(InputFormat.Name, InputFormat.ClockRate, InputFormat.Parameters, offset)
            Dim formatAttr As Sdp.FormatParametersAttribute

            ' If no rtpmap matches the Opus format, the description is left unchanged.
            If (attribute IsNot Nothing) Then
                formatAttr = mediaDescription.GetFormatParametersAttribute(attribute.PayloadType)
                ' An existing fmtp line for the payload type is reused instead of adding a second
                ' one.
                If (formatAttr Is Nothing) Then
                    formatAttr = New Sdp.FormatParametersAttribute(attribute.PayloadType)
                    mediaDescription.InsertMediaAttribute(formatAttr, offset + 1)
                End If
                formatAttr.SetFormatSpecificParameter("useinbandfec", "1")
            End If

        End If
        Return Nothing
    End Function

    Private Function Depacketize(ByVal audioFrame As AudioFrame, ByVal inputBuffer As AudioBuffer) As Byte()
        Dim results() As Byte
        If m_Depack IsNot Nothing Then
            ' The depacketizer leaves its result on audioFrame.LastBuffer, whose data buffers are
            ' joined in order into one array.
            m_Depack.Depacketize(audioFrame, inputBuffer)
            Using ms As New System.IO.MemoryStream()
                For Each db As VALMEBEX.IceLink.DataBuffer In audioFrame.LastBuffer.DataBuffers
                    ms.Write(db.Data, db.Index, db.Length)
                Next
                results = ms.ToArray()
            End Using

        Else
            Return Nothing
        End If
        Return results
    End Function

    Protected Overrides Sub DoProcessFrame(ByVal frame As VALMEBEX.IceLink.AudioFrame, ByVal inputBuffer As VALMEBEX.IceLink.AudioBuffer)

        ' Gap handling runs before the real packet is queued, so placeholders for missing packets
        ' land ahead of it.
        UpdateSequenceNumber(inputBuffer)

        m_Instance.PacketsRecieved(inputBuffer.DataBuffers, False)

        Dim audio() As Byte = Depacketize(frame, inputBuffer)

        If audio IsNot Nothing Then
            QueueSampleInternal(frame.Timestamp, audio)
        End If

    End Sub
#End Region

    Public Overrides ReadOnly Property Label As String
        Get
            Return "AudioSink"
        End Get
    End Property

End Class
