''' <summary>
''' Routes one slice of a multi-channel stream into its own AAC encoder with ADTS framing, using
''' FAACEncoder above four channels and VCAACEncoder otherwise. Write takes m_Channels adjacent
''' channels from each interleaved frame of the source, starting at startChannel, and copies them
''' into the reusable m_Sample. Offsets are measured in bytes, at four per Single. Example: a
''' 2-channel stream at startChannel 2 of an 8-channel source copies 8 bytes per frame from byte
''' offsets 8, 40, 72 and so on. It then hands m_Sample, with the source timestamp, to the encoder.
''' The encoder's output is read through AudioEncoder, and disposing the stream disposes the
''' encoder.
''' </summary>
Public Class TSAudioStream
    Inherits VCBase

    Dim m_AudioEncoder As VCAudioEncoderBase
    Dim m_AudioIndex As Integer
    Dim m_SampleRate As Integer
    Dim m_Channels As Integer
    Dim m_Bandwidth As Integer
    Dim m_Sample As VCSample

    Public Sub New(ByVal idx As Integer, ByVal sRate As Integer, ByVal ch As Integer, ByVal bandwdth As Integer)
        m_AudioIndex = idx
        m_SampleRate = sRate
        m_Channels = ch
        m_Bandwidth = bandwdth
        m_Sample = New VCSample(sRate, sRate, ch, 0)
        If ch > 4 Then
            m_AudioEncoder = New FAACEncoder(m_SampleRate, m_Channels, m_Bandwidth, True)
        Else
            m_AudioEncoder = New VCAACEncoder(m_SampleRate, m_Channels, m_Bandwidth, True)
        End If
    End Sub
    Public ReadOnly Property Index() As Integer
        Get
            Return m_AudioIndex
        End Get
    End Property
    Public Function Write(ByVal s As VCSample, ByVal startChannel As Integer) As Boolean
        Dim totalSamples As Integer = s.SamplesPerChannel
        Dim copyLenPerChannel As Integer = m_Channels * 4
        Dim srcSamples() As Single = s.Samples
        Dim dstSamples() As Single = m_Sample.Samples
        Dim srcOffset As Integer = startChannel * 4
        Dim srcJump As Integer = s.Channels * 4
        Dim dstOffset As Integer = 0
        For i As Integer = 0 To totalSamples - 1 Step 1
            Buffer.BlockCopy(srcSamples, srcOffset, dstSamples, dstOffset, copyLenPerChannel)
            dstOffset += copyLenPerChannel
            srcOffset += srcJump
        Next
        m_Sample.Timestamp = s.Timestamp
        m_Sample.SamplesPerChannel = totalSamples
        Return m_AudioEncoder.WriteSamples(m_Sample)
    End Function
    Public ReadOnly Property AudioEncoder() As VCAudioEncoderBase
        Get
            Return m_AudioEncoder
        End Get
    End Property
    Protected Overrides Sub DisposeInternal()
        If m_AudioEncoder IsNot Nothing Then
            m_AudioEncoder.Dispose()
            m_AudioEncoder = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
