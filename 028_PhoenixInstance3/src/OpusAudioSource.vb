' Encodes PCM audio to Opus and feeds it into the media pipeline as an audio source. Send wraps
' the caller's bytes in a frame, and Encode runs them through the codec and then the packetizer.
' Only a non-empty result is reported to the owning instance and raised downstream. The codec and
' packetizer are created together in the constructor and released in DoDestroy; after that, Send
' returns False.
Imports VALMEBEX.IceLink
Imports FMIceLink = VALMEBEX.IceLink
Imports System

Friend Class OpusAudioSource
    Inherits FMIceLink.AudioSource

    'core codec
    Private m_Codec As PhoenixLibrary.OpusCodec
    ''' <summary>
    ''' Field initializers run after MyBase.New but before the rest of the constructor, so this
    ''' config is ready when the codec is built from its clock rate and channel count.
    ''' </summary>
    Private m_Config As FMIceLink.AudioConfig = OpusFormat.CreateConfig()
    Private m_Pack As OpusPacketizer

    Private m_Instance As IceLink3Instance

    Public Sub New(instance As IceLink3Instance)
        MyBase.New(OpusFormat.Create())
        m_Codec = New PhoenixLibrary.OpusCodec(m_Config.ClockRate, m_Config.ChannelCount, 20)
        m_Codec.CreateEncoder()
        m_Pack = New OpusPacketizer(m_Config)
        m_Instance = instance
    End Sub

    Protected Overrides Sub DoDestroy()
        MyBase.DoDestroy()

        If (m_Codec IsNot Nothing) Then
            m_Codec.Dispose()
            m_Codec = Nothing
        End If

        If (m_Pack IsNot Nothing) Then
            m_Pack.Destroy()
            m_Pack = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Starting and stopping need no work, so both futures resolve at once.
    ''' </summary>
    Protected Overrides Function DoStart() As VALMEBEX.IceLink.Future(Of Object)

        Return Promise(Of Object).ResolveNow()
    End Function

    Protected Overrides Function DoStop() As VALMEBEX.IceLink.Future(Of Object)

        Return Promise(Of Object).ResolveNow()
    End Function

    Public Overrides ReadOnly Property Label() As String
    Get
        Return "AudioSource"
    End Get
    End Property

    Public Function Send(data As PhoenixLibrary.WebRTCData) As Boolean
        Dim audioFrame As New AudioFrame(20)
        audioFrame.RtpTimestamp = data.Timestamp
        audioFrame.Timestamp = data.Timestamp
        audioFrame.SynchronizationSource = -1L
        Dim inputBuffer As New AudioBuffer(DataBuffer.Wrap(data.Data, data.Index, data.Length), OutputFormat)
        Dim size As Integer

        size = Encode(audioFrame, inputBuffer)
        If (size > 0) Then
            m_Instance.PacketsSent(audioFrame.LastBuffer.DataBuffers, False)
            ' The sample count is the byte length divided by 4 and rounded by CInt: 3840 bytes
            ' give 960, and 3842 bytes give 960.5, which rounds to even 960.
            m_Instance.SamplesEncoded(CInt(data.Length / 4), 48000, 0, False)
            RaiseFrame(audioFrame)

            Return True
        End If

        Return False
    End Function

    Private Function Encode(audioFrame As FMIceLink.AudioFrame, inputBuffer As FMIceLink.AudioBuffer) As Integer
        If (m_Codec IsNot Nothing) Then
            Dim output As Byte() = m_Codec.Encode(inputBuffer.DataBuffer.Data, CInt(inputBuffer.DataBuffer.Length / 4))
            ' The input buffer now carries the encoded bytes for the packetizer. Without a
            ' packetizer it is still replaced, but 0 is returned and Send reports failure.
            inputBuffer.DataBuffer = DataBuffer.Wrap(output)


            If (m_Pack IsNot Nothing) Then
                m_Pack.Packetize(audioFrame, inputBuffer)
                Return output.Length
            End If
        End If

        Return 0
    End Function

    Public Sub SetPacketLoss(percent As Integer)
        If (m_Codec IsNot Nothing) Then
            m_Codec.SetPacketLoss(percent)
        End If
    End Sub

End Class
