''' <summary>
''' Encodes interleaved float audio to AAC with the native codec library, optionally prefixing each
''' packet with a 7-byte ADTS header. WriteSamples appends samples to a staging buffer, cuts it into
''' frames of the codec's fixed samples per channel, converts each frame to planar layout and
''' encodes it. ReadAllSamples drains finished packets into a locked queue after each frame.
''' ReadSamples hands queued packets out one at a time, so filling and draining may run on different
''' threads. Timestamps count samples per channel.
''' </summary>
Public Class VCAACEncoder
    Inherits VCAudioEncoderBase

    Private m_SampleRate As Integer
    Private m_Channels As Integer
    Private m_Bitrate As Integer
    Private m_Instance As IntPtr
    ''' <summary>
    ''' Samples per channel in one codec frame; every buffer size below is derived from it after
    ''' FF_SetAudioCodec has been called.
    ''' </summary>
    Private m_FixedSamplesPerChannel As Integer
    Private m_TempBuffer As Single()
    ''' <summary>
    ''' Byte offset of the end of buffered data in m_TempBuffer, not a float index.
    ''' </summary>
    Private m_TempBufferPosition As Integer
    ''' <summary>
    ''' Sample timestamp just past the last buffered sample.
    ''' </summary>
    Private m_TempBufferTimestamp As Long
    Private m_FixedBuffer As Single()
    Private m_OutQueue As Generic.Queue(Of VCData)
    Private m_OutLength As Integer
    Private m_ADTS As ADTSWriter

    Private m_HeaderLength As Integer = 0
    Private Const BytesPerSample As Integer = 4
    Private m_Frame As calneRelCodecLibrary.FFFrame = New calneRelCodecLibrary.FFFrame(8)

    Sub New(ByVal sampleRate As Integer, ByVal ch As Integer, ByVal br As Integer, ByVal adts As Boolean)
        If ch > 8 Then Throw New VCException("This encoder supports a maximum of 8 channels Of audio.")

        m_SampleRate = sampleRate
        m_Channels = ch
        m_Bitrate = br

        m_Instance = calneRelCodecLibrary.FF_CreateInstance()
        If m_Instance = IntPtr.Zero Then
            Throw New VCException("Error creating encoder instance.")
        End If

        Dim hr As Integer
        m_FixedSamplesPerChannel = 0
        hr = calneRelCodecLibrary.FF_SetAudioCodec(m_Instance, "aac", 0, sampleRate, ch, br, m_FixedSamplesPerChannel, 0)
        If hr <> 0 Then
            calneRelCodecLibrary.FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
            Throw New VCException("Error configuring audio encoder: " & hr.ToString)
        End If

        Dim bu As Integer = sampleRate * ch

        ' Holds sampleRate × channels floats, one second of interleaved audio.
        m_TempBuffer = New Single(bu - 1) {}
        bu = (m_FixedSamplesPerChannel) * ch
        m_FixedBuffer = New Single(bu - 1) {}

        ' Bytes in one frame: 1024 samples × 2 channels × 4 = 8192; the native frame buffer below
        ' has this size and is freed in DisposeInternal.
        m_OutLength = m_FixedSamplesPerChannel * ch * BytesPerSample

        m_Frame.NumSamples = m_FixedSamplesPerChannel
        m_Frame.Data(0) = Runtime.InteropServices.Marshal.AllocHGlobal(m_OutLength)

        m_OutQueue = New Generic.Queue(Of VCData)

        If adts Then
            m_ADTS = New ADTSWriter(MPEG4AudioObjectType.AACLC, sampleRate, ch)
            ' ADTS header length in bytes, reserved ahead of each packet's payload.
            m_HeaderLength = 7
        End If
    End Sub

    Protected Overrides Sub DisposeInternal()
        If m_Instance <> IntPtr.Zero Then
            calneRelCodecLibrary.FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
        End If
        If m_Frame.Data(0) <> IntPtr.Zero Then
            Runtime.InteropServices.Marshal.FreeHGlobal(m_Frame.Data(0))
            m_Frame.Data(0) = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub

    Public ReadOnly Property FixedSamplesPerChannel As Integer
        Get
            Return m_FixedSamplesPerChannel
        End Get
    End Property

    Public Overrides Function WriteSamples(ByVal s As VCSample) As Boolean
        ' bl is in bytes because BlockCopy offsets are bytes, which is why m_TempBufferPosition
        ' counts bytes.
        Dim bl As Integer = s.SamplesPerChannel * m_Channels * BytesPerSample
        Buffer.BlockCopy(s.Samples, 0, m_TempBuffer, m_TempBufferPosition, bl)
        m_TempBufferPosition += bl

        m_TempBufferTimestamp = s.Timestamp + (s.SamplesPerChannel)

        Dim i As Integer = 0
        Dim icount As Integer = (m_FixedSamplesPerChannel) * m_Channels * BytesPerSample

        ' ts is the timestamp of the oldest buffered sample. Stereo, 1024-sample frames: 1600
        ' bytes left over plus 960 new samples stamped 10000 gives position 9280 and end 10960, so
        ' ts = 10960 - 1160 = 9800. One frame is encoded, then 1088 bytes (136 samples) stay and
        ' the stored timestamp becomes 10824.
        Dim ts As Long = m_TempBufferTimestamp - (m_TempBufferPosition / (m_Channels * BytesPerSample))
        Dim hr As Integer = 0

        While i <= (m_TempBufferPosition - icount)
            ' The byte offset i is divided by 4 to get the float index.
            VCUtils.ConvertToPlanar(m_TempBuffer, CInt(i / BytesPerSample), m_FixedBuffer, m_FixedSamplesPerChannel, m_Channels)
            m_Frame.PTS = ts
            Runtime.InteropServices.Marshal.Copy(m_FixedBuffer, 0, m_Frame.Data(0), m_FixedBuffer.Length)
            hr = calneRelCodecLibrary.FF_EncodeFrame(m_Instance, calneRelCodecLibrary.FFStreamType.Audio, m_Frame)
            ' On an encode error the loop stops before advancing i, so that frame's samples stay
            ' buffered and False is returned.
            If hr <> 0 Then Exit While

            ts += m_FixedSamplesPerChannel
            i += icount

            ' Finished packets are drained after every frame so the queue keeps up with encoding.
            ReadAllSamples()
        End While

        m_TempBufferPosition -= i
        ' Leftover bytes, fewer than one frame, move to the front for the next call.
        If m_TempBufferPosition > 0 And i > 0 Then Buffer.BlockCopy(m_TempBuffer, i, m_TempBuffer, 0, m_TempBufferPosition)

        m_TempBufferTimestamp = ts

        If hr = 0 Then Return True Else Return False
    End Function

    Private Sub ReadAllSamples()
        Do
            Dim p As New calneRelCodecLibrary.FFPacket
            If calneRelCodecLibrary.FF_ReadPacket(m_Instance, calneRelCodecLibrary.FFStreamType.Audio, p) <> 0 Then Exit Do
            Dim out As VCData = Nothing
            If Not m_ADTS Is Nothing Then
                out = New VCData(p.Length + m_HeaderLength)
                ' The header is written into the first 7 bytes, and the packet payload follows it.
                m_ADTS.WriteHeader(out.Data, p.Length)
                Runtime.InteropServices.Marshal.Copy(p.Buffer, out.Data, m_HeaderLength, p.Length)
            Else
                out = New VCData(p.Length)
                Runtime.InteropServices.Marshal.Copy(p.Buffer, out.Data, 0, p.Length)
            End If
            out.Timestamp = p.PTS

            SyncLock m_OutQueue
                m_OutQueue.Enqueue(out)
            End SyncLock

            ' Each packet goes back to the library only after its bytes have been copied out.
            calneRelCodecLibrary.FF_ReturnPacket(m_Instance, p)
        Loop
    End Sub

    Public Overrides Function ReadSamples() As VCData
        ' Count is checked again inside the lock because another thread may dequeue in between.
        If m_OutQueue.Count > 0 Then
            SyncLock m_OutQueue
                If m_OutQueue.Count > 0 Then
                    Return m_OutQueue.Dequeue()
                End If
            End SyncLock
        End If

        Return Nothing
    End Function
End Class
