' Encodes interleaved float audio to AAC through the native libfaac encoder and queues the encoded
' bytes for a reader. The constructor opens and configures the native encoder, then sizes a frame
' buffer from the frame length the library reports. WriteSamples converts each incoming block to
' 16-bit PCM and fills that frame buffer, encoding every full frame. For each call that produced
' output it enqueues one timestamped VCData, and a partial frame stays buffered for the next call.
' ReadSamples pulls from the same queue under a lock, and DisposeInternal closes the native
' handle.
Imports System.Runtime.InteropServices

Public Class FAACEncoder
    Inherits VCAudioEncoderBase

    Private m_SampleRate As Integer ' The sample rate
    Private m_Channels As Integer ' The number of channels
    Private m_BitRatePerChannel As Integer ' The bitrate used
    Private m_ADTS As Boolean
    Private m_Handle As IntPtr
    ''' <summary>
    ''' Total sample count across all channels for one encoder frame, set through faacEncOpen; the
    ''' per-channel frame length is this divided by m_Channels.
    ''' </summary>
    Private m_InputSamples As Integer ' The number of samples per frame
    Private m_MaxOutputBytes As Integer
    Private m_OutputBuffer() As Byte
    Private m_ReadBuffer() As Byte
    ''' <summary>
    ''' Byte offset of the next free position in m_ReadBuffer; bytes before it carry over between
    ''' WriteSamples calls until a frame fills.
    ''' </summary>
    Private m_ReadBufferPos As Integer
    ''' <summary>
    ''' Long.MinValue marks that no block has arrived yet; the first block's timestamp becomes the
    ''' base for all output timestamps.
    ''' </summary>
    Private m_StartTimestamp As Long = Long.MinValue
    Const BYTES_PER_SAMPLE As Integer = 2
    Private m_TempBuffer() As Byte = {}
    ''' <summary>
    ''' Per-channel samples already emitted; it advances only after a block is queued, so each
    ''' block's timestamp reflects earlier output only.
    ''' </summary>
    Dim m_TotalSamples As Long = 0
    Dim m_SampleDuration As Long = 0
    Dim m_Duration As Long = 0

    Dim m_OutQueue As Queue(Of VCData)
    Dim m_Temp16 As Short()
     Dim m_ADTSWriter As ADTSWriter

    Public Sub New(ByVal sampleRate As Integer, ByVal ch As Integer, ByVal br As Integer, ByVal adts As Boolean)
        If ch > 8 Then
            Throw New VCException("This encoder supports a maximum of 8 channels Of audio.")
        End If
        ' Scales the requested bitrate by sampleRate/44100, then splits it across channels.
        ' Example: br 128000 at 48000 Hz gives 6144000000 / 44100 = 139319.7, rounded to 139320,
        ' then 69660 per channel for stereo. The Long keeps br * sampleRate from overflowing
        ' Integer.
        Dim rate As Long = br
        rate = rate * sampleRate
        rate = CLng(rate / 44100)

        m_BitRatePerChannel = rate / ch
        m_SampleRate = sampleRate
        m_Channels = ch
        m_ADTS = adts

        If adts Then
            m_ADTSWriter = New ADTSWriter(MPEG4AudioObjectType.AACLC, sampleRate, ch)
        End If
        ' m_InputSamples and m_MaxOutputBytes are handed to the library here, and the buffer sizes
        ' below depend on the values they hold after this call.
        m_Handle = libfaac.faacEncOpen(m_SampleRate, m_Channels, m_InputSamples, m_MaxOutputBytes)
        If m_Handle = IntPtr.Zero Then
            Throw New VCException("Could not create FAAC Encoder")
        End If
        Dim faacConfig As libfaac.faacEncConfiguration = New libfaac.faacEncConfiguration()
        ' The current configuration is copied out of native memory and edited as a managed
        ' structure. It is then written back to the same pointer before faacEncSetConfiguration
        ' applies it.
        Dim pConfig As IntPtr = libfaac.faacEncGetCurrentConfiguration(m_Handle)
        faacConfig = CType(Marshal.PtrToStructure(pConfig, GetType(libfaac.faacEncConfiguration)), libfaac.faacEncConfiguration)
        faacConfig.aacObjectType = 2 ' LC Audio
        faacConfig.inputformat = 1 ' PCM 2 bytes
        faacConfig.useTns = 0 ' False
        faacConfig.useLfe = 0 ' False
        faacConfig.allowMidside = 1 ' True
        If adts Then
            faacConfig.outputformat = 1 ' ADTS
        Else
            faacConfig.outputformat = 0 ' RAW
        End If

        faacConfig.bandwidth = 0 ' Use defaults
        faacConfig.quantqual = 0 ' Use defaults

        faacConfig.bitRate = CUInt(m_BitRatePerChannel)
        ' Only 4, 6 and 8 channels get an explicit map; any other count keeps the map the library
        ' returned.
        If ch = 4 Then
            ' Speaker Mapping
            ' Speaker assignment......Index.....Channel output order
            faacConfig.channel_map(0) = 2 ' c ==> lfe!
            faacConfig.channel_map(1) = 0 ' fl ==> fal
            faacConfig.channel_map(2) = 1 ' fr ==> far
            faacConfig.channel_map(3) = 3 ' s ==> fc
        ElseIf ch = 6 Then
            ' Speaker Mapping
            ' Speaker assignment......Index.....Channel output order
            faacConfig.channel_map(0) = 2 ' c ==> fc
            faacConfig.channel_map(1) = 0 ' fl ==> fal
            faacConfig.channel_map(2) = 1 ' fr ==> far
            faacConfig.channel_map(3) = 4 ' sl ==> fd
            faacConfig.channel_map(4) = 5 ' sr ==> fe
            faacConfig.channel_map(5) = 3 ' lfe
        ElseIf ch = 8 Then
            ' Speaker Mapping
            ' Speaker assignment......Index.....Channel output order
            faacConfig.channel_map(0) = 2 ' c ==> fc
            faacConfig.channel_map(1) = 0 ' fl ==> fal
            faacConfig.channel_map(2) = 1 ' fr ==> far
            faacConfig.channel_map(3) = 6 ' bl ==> fb
            faacConfig.channel_map(4) = 7 ' br ==> fb
            faacConfig.channel_map(5) = 4 ' sl ==> fd
            faacConfig.channel_map(6) = 5 ' sr ==> fe
            faacConfig.channel_map(7) = 3 ' lfe
        End If

        ' False tells the marshaller not to free anything held by the existing native structure
        ' before overwriting it.
        Marshal.StructureToPtr(faacConfig, pConfig, False)
        Dim retConfig As Integer = libfaac.faacEncSetConfiguration(m_Handle, pConfig)
        ' On rejection the handle is closed and cleared before throwing, because a throwing
        ' constructor hands no object back on which DisposeInternal could later run.
        If retConfig <> 1 Then ' Success
            libfaac.faacEncClose(m_Handle)
            m_Handle = IntPtr.Zero
            Throw New VCException("FAAC configuration is not supported")
        End If

        ReDim m_OutputBuffer(m_MaxOutputBytes - 1)
        ' Two bytes per 16-bit sample, so one full buffer is exactly one encoder frame.
        ReDim m_ReadBuffer(m_InputSamples * 2 - 1)
        m_ReadBufferPos = 0

        ' Example: if the library reports 2048 input samples for stereo, each frame covers 1024
        ' samples per channel.
        m_SampleDuration = CLng(m_InputSamples / m_Channels)
        m_Duration = SamplesToTimestamp(m_SampleDuration)

        ReDim m_Temp16(m_InputSamples - 1)
        m_OutQueue = New Queue(Of VCData)

    End Sub
    Private Function SamplesToTimestamp(ByVal samples As Long) As Long
        ' Converts a per-channel sample count to 100-nanosecond ticks. Example: 1024 samples at
        ' 48000 Hz gives 10240000000 / 48000 = 213333.3, stored as 213333.
        samples = samples * 10000000
        samples = samples / m_SampleRate
        Return samples
    End Function
    Public Overrides Function WriteSamples(ByVal s As VCSample) As Boolean


        If m_StartTimestamp = Long.MinValue Then
            m_StartTimestamp = s.Timestamp
        End If

        ' Total interleaved samples in this block; s.Samples must hold at least this many values.
        Dim sampleCount As Integer = s.SamplesPerChannel * s.Channels

        ' The scratch array only grows, so steady block sizes reuse one allocation.
        If m_Temp16.Length < sampleCount Then
            ReDim m_Temp16(sampleCount - 1)
        End If

        ' convert 32 to 16
        For i As Integer = 0 To sampleCount - 1 Step 1
            Dim f As Single = s.Samples(i)
            ' Values outside [-1, 1] are clamped. Inside that range, scaling by 32767 with VB
            ' rounding maps 0.5 to 16383.5, which becomes 16384.
            If f >= 1.0F Then
                m_Temp16(i) = 32767
            ElseIf f <= -1.0F Then
                m_Temp16(i) = -32768
            Else
                m_Temp16(i) = CShort(f * 32767)
            End If
        Next


        Dim totalSamples As Long = 0
        Using ms As New IO.MemoryStream()

            Dim dstPos As Integer = 0
            Dim byteCount As Integer = sampleCount * BYTES_PER_SAMPLE
            ' dstPos counts bytes, not samples, because Buffer.BlockCopy works in byte offsets
            ' even on the Short array. Each pass copies whatever fits in the rest of the current
            ' frame.
            While dstPos < byteCount
                Dim i1 As Integer = m_ReadBuffer.Length - m_ReadBufferPos
                Dim i2 As Integer = byteCount - dstPos
                Dim copyBytes As Integer = Math.Min(i1, i2)

                Buffer.BlockCopy(m_Temp16, dstPos, m_ReadBuffer, m_ReadBufferPos, copyBytes)
                dstPos += copyBytes
                m_ReadBufferPos += copyBytes
                ' Check if we have a full buffer 
                If m_ReadBufferPos >= m_ReadBuffer.Length Then
                    ' The position resets before encoding, because the whole buffer goes to
                    ' faacEncEncode as one frame of m_InputSamples samples.
                    m_ReadBufferPos = 0
                    ' Save some output
                    Dim outputLen As Integer = libfaac.faacEncEncode(m_Handle, m_ReadBuffer, m_InputSamples, m_OutputBuffer, m_MaxOutputBytes)
                    ' A frame that yields no bytes adds no duration, so timestamps follow only the
                    ' frames that produced output.
                    If outputLen > 0 Then
                        If m_ADTS Then
                            ' The ADTS writer is given the payload length, which is the output
                            ' minus the 7-byte ADTS header.
                            m_ADTSWriter.WriteHeader(m_OutputBuffer, outputLen - 7)
                        End If
                        ms.Write(m_OutputBuffer, 0, outputLen)
                        totalSamples += m_SampleDuration
                    End If

                End If

            End While

            If ms.Length > 0 Then
                Dim d As VCData = New VCData()
                Dim bytes() As Byte = ms.ToArray()
                d.Data = bytes
                d.DataLength = bytes.Length
                d.DataOffset = 0
                ' The stamp uses totals from earlier blocks only. Example: after two earlier
                ' 1024-sample frames at 48000 Hz, this block is stamped start + 426667 ticks.
                d.Timestamp = m_StartTimestamp + SamplesToTimestamp(m_TotalSamples)

                m_TotalSamples += totalSamples

                ' The queue is locked because ReadSamples may dequeue from another thread.
                SyncLock m_OutQueue
                    m_OutQueue.Enqueue(d)
                End SyncLock
            End If
        End Using
        Return True
    End Function
    Public Overrides Function ReadSamples() As VCData
        ' The unlocked count check is only a fast path; Count is rechecked under the lock before
        ' dequeuing. Returns Nothing when nothing is queued.
        If m_OutQueue.Count > 0 Then
            SyncLock m_OutQueue
                If m_OutQueue.Count > 0 Then
                    Return m_OutQueue.Dequeue()
                End If
            End SyncLock
        End If
        Return Nothing
    End Function
    Protected Overrides Sub DisposeInternal()
        ' Clearing the handle makes a repeated dispose skip the native close.
        If m_Handle <> IntPtr.Zero Then
            libfaac.faacEncClose(m_Handle)
            m_Handle = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub

End Class
