''' <summary>
''' Turns the ADTS-framed AAC packets of one stream into decoded audio samples held in a short
''' queue. Write parses each packet's header, creates the decoder from the first header's sample
''' rate and channel count, and feeds it the frame payload with a start time derived from the 90 kHz
''' PTS. Each Write queues at most one decoded sample, which consumers take out through GetSample,
''' PeekSample or CopyNextSample.
''' </summary>
Public Class SRTAudioStream
    Inherits VCBase

    Private m_StreamIndex As Integer
    Private m_ADTS As ADTSReader
    Private m_AudioDecoder As VCAudioDecoderBase
    Private m_SampleRate As Integer
    Private m_OutputSampleRate As Integer
    Private m_Channels As Integer
    Private m_Queue As New Generic.Queue(Of VCSample)

    Private Const MAX_QUEUE As Integer = 8

    Public Sub New(streamIndex As Integer)
        m_StreamIndex = streamIndex
        m_ADTS = New ADTSReader
    End Sub

    Public ReadOnly Property Index As Integer
        Get
            Return m_StreamIndex
        End Get
    End Property

    Public ReadOnly Property SampleRate As Integer
        Get
            Return m_SampleRate
        End Get
    End Property

    Public ReadOnly Property OutputSampleRate As Integer
        Get
            Return m_OutputSampleRate
        End Get
    End Property

    Public ReadOnly Property Channels As Integer
        Get
            Return m_Channels
        End Get
    End Property

    Public Sub Write(pkt As calneRelCodecLibrary.FFPacket)
        m_ADTS.ReadHeader(pkt.Buffer)
        ' The format is fixed by the first packet. Later headers still move the payload offset but
        ' do not rebuild the decoder.
        If m_AudioDecoder Is Nothing Then
            m_AudioDecoder = New VCAACDecoder(m_ADTS.SampleRate, m_ADTS.Channels)
            m_SampleRate = m_ADTS.SampleRate
            m_OutputSampleRate = m_ADTS.SampleRate
            m_Channels = m_ADTS.Channels
            VCLogging.WriteInfo("Audio.NewFormat: " & m_StreamIndex & "," & m_ADTS.Type.ToString & "," & m_SampleRate & "," & Channels)
        End If

        ' Rescales the PTS from 90 kHz ticks to samples; for example, PTS 180000 at 48000 Hz gives
        ' 96000.
        Dim sampleStart = CLng(pkt.PTS * m_ADTS.SampleRate / 90000)

        m_AudioDecoder.WriteSamples(pkt.Buffer, m_ADTS.FramesOffset, pkt.Length - m_ADTS.FramesOffset, sampleStart)

        Dim sample = m_AudioDecoder.ReadSamples()
        If Not sample Is Nothing Then
            ' A decoded rate twice the header rate, as with SBR, raises the output rate; for
            ' example, a 24000 Hz header decoded at 48000 Hz sets the output rate to 48000.
            If sample.SampleRate = (m_OutputSampleRate * 2) Then
                m_OutputSampleRate = sample.SampleRate
                VCLogging.WriteInfo("Audio.SBR: " & m_StreamIndex)
            End If

            ' When eight samples are already waiting, the new sample is dropped and the queued
            ' ones are kept.
            If m_Queue.Count < MAX_QUEUE Then
                m_Queue.Enqueue(sample)
            Else
                VCLogging.WriteInfo("Audio.Overflow: " & m_StreamIndex)
            End If
        End If
    End Sub

    Public Function GetSample() As VCSample
        If m_Queue.Count > 0 Then
            Return m_Queue.Dequeue
        Else
            Return Nothing
        End If
    End Function

    Public ReadOnly Property BufferCount As Integer
        Get
            Return m_Queue.Count
        End Get
    End Property

    Public Function PeekSample() As VCSample
        If m_Queue.Count > 0 Then
            Return m_Queue.Peek
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Interleaves one queued sample into dst, starting at channel offset dstIndex, with a stride
    ''' of dstChannels floats. Offsets are counted in bytes, four per Single. With 2 source
    ''' channels, dstChannels 6 and dstIndex 2, each frame fills floats 2 and 3 of every 6. Nothing
    ''' is written when the queue is empty.
    ''' </summary>
    Public Sub CopyNextSample(samplesPerChannel As Integer,
                                  dst() As Single,
                                  dstIndex As Integer,
                                  dstChannels As Integer)

        Dim sample As VCSample = GetSample()
        If Not sample Is Nothing Then
            Dim srcIndex As Integer = 0
            Dim dstOffset As Integer = dstIndex * 4
            For i As Integer = 0 To samplesPerChannel - 1
                Buffer.BlockCopy(sample.Samples, srcIndex, dst, dstOffset, m_Channels * 4)
                srcIndex += m_Channels * 4
                dstOffset += dstChannels * 4
            Next
        End If
    End Sub

    Protected Overrides Sub DisposeInternal()
        If Not m_AudioDecoder Is Nothing Then
            m_AudioDecoder.Dispose()
            m_AudioDecoder = Nothing
        End If
        If Not m_Queue Is Nothing Then
            m_Queue.Clear()
        End If
        MyBase.DisposeInternal()
    End Sub

End Class
