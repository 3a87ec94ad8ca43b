''' <summary>
''' Audio from the default input device through an AudioToolbox input queue, as 32-bit float.
''' </summary>
Public Class OSXAudioProvider
    Inherits AudioProviderBase

    Public Const DEFAULT_INPUT As String = "Default Input"

    Public Overrides Function GetDevices() As AudioDevice()
        ' This is the only device offered, and its ID is Nothing.
        Return {New AudioDevice(DEFAULT_INPUT, Nothing)}
    End Function

    Public Overrides Function Create(d As AudioDevice) As AudioCaptureBase
        ' The device argument is not read, so every capture opens the default input.
        Return New OSXAudioCapture()
    End Function

    ''' <summary>
    ''' The queue's thread hands each filled buffer to Capture as an interleaved block; Capture
    ''' turns it into planar samples.
    ''' </summary>
    Private Class OSXAudioCapture
        Inherits AudioCaptureBase

        Private Const SAMPLE_RATE As Integer = 48000
        Private Const CHANNELS As Integer = 2
        ''' <summary>
        ''' 4800 frames times 2 channels times 4 bytes gives 38,400 bytes, which is 100 ms at 48000
        ''' Hz. The same size is used for m_Buffer, which holds one planar block.
        ''' </summary>
        Private Const BUFFER_BYTES As Integer = 4800 * CHANNELS * 4

        Private m_Queue As IntPtr
        ''' <summary>
        ''' The delegate is held in a field so the garbage collector cannot reclaim it while the
        ''' native queue still calls it.
        ''' </summary>
        Private m_Callback As AudioQueueInputCallback
        ''' <summary>
        ''' Blocks are filled on the queue's callback thread and drained by Capture's caller, so
        ''' every access is under SyncLock m_Blocks.
        ''' </summary>
        Private m_Blocks As New Queue(Of Single())
        ''' <summary>
        ''' This memory is allocated once and freed in Dispose. Capture hands out this pointer,
        ''' which is why a block stays valid only until the next Capture.
        ''' </summary>
        Private m_Buffer As IntPtr = Marshal.AllocHGlobal(BUFFER_BYTES)

        Public Sub New()
            Dim f As New AudioStreamBasicDescription
            f.mSampleRate = SAMPLE_RATE
            f.mFormatID = &H6C70636D ' lpcm
            f.mFormatFlags = 1 Or 8 ' float, packed
            f.mChannelsPerFrame = CHANNELS
            f.mBitsPerChannel = 32
            f.mBytesPerFrame = CHANNELS * 4
            f.mFramesPerPacket = 1
            f.mBytesPerPacket = CHANNELS * 4
            m_Callback = AddressOf _InputCallback
            ' With no run loop given, callbacks arrive on a thread owned by the audio queue. A
            ' nonzero status aborts construction with HALException.
            If AudioQueueNewInput(f, m_Callback, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, 0, m_Queue) <> 0 Then
                Throw New HALException("Audio input could not be opened")
            End If
            ' Three buffers rotate so the queue can keep recording into one while a filled one is
            ' copied and handed back.
            For i As Integer = 1 To 3
                Dim b As IntPtr
                AudioQueueAllocateBuffer(m_Queue, BUFFER_BYTES, b)
                AudioQueueEnqueueBuffer(m_Queue, b, 0, IntPtr.Zero)
            Next
            ' The queue starts only once all three buffers are enqueued.
            AudioQueueStart(m_Queue, IntPtr.Zero)
        End Sub

        Private Sub _InputCallback(userData As IntPtr, aq As IntPtr, buffer As IntPtr, startTime As IntPtr, packets As UInteger, packetDescs As IntPtr)
            ' AudioQueueBuffer: capacity, then the data pointer and its byte size at pointer alignment.
            Dim data As IntPtr = Marshal.ReadIntPtr(buffer, IntPtr.Size)
            ' This reads the buffer's byte count, which is at offset 16 on a 64-bit process.
            Dim bytes As Integer = Marshal.ReadInt32(buffer, IntPtr.Size * 2)
            ' The array holds bytes/4 floats: a full 38,400-byte buffer gives 9,600 interleaved
            ' values.
            Dim block(bytes \ 4 - 1) As Single
            ' The samples are copied out before the buffer is re-enqueued, because the queue
            ' reuses that memory.
            Marshal.Copy(data, block, 0, block.Length)
            SyncLock m_Blocks
                m_Blocks.Enqueue(block)
            End SyncLock
            AudioQueueEnqueueBuffer(aq, buffer, 0, IntPtr.Zero)
        End Sub

        ''' <summary>
        ''' Completed with Samples 0 when no block is waiting.
        ''' </summary>
        Public Overrides Function Capture(d As AudioCaptureData) As AudioCaptureResult
            Dim block As Single() = Nothing
            SyncLock m_Blocks
                ' Only one block is taken per call; any others stay queued for later calls.
                If m_Blocks.Count > 0 Then block = m_Blocks.Dequeue()
            End SyncLock
            ' Samples is reset first, so the caller sees 0 when nothing was waiting, while Data
            ' keeps its last value.
            d.Samples = 0
            If block Is Nothing Then Return AudioCaptureResult.Completed

            ' This counts frames, so 9,600 floats give 4,800 samples per channel.
            Dim samples As Integer = block.Length \ CHANNELS
            Dim planar(block.Length - 1) As Single
            For i As Integer = 0 To samples - 1
                For c As Integer = 0 To CHANNELS - 1
                    ' Interleaved L0 R0 L1 R1 becomes L0 L1 ... R0 R1. For example, with 4,800
                    ' samples, channel 1 of frame 10 moves from block(21) to planar(4810).
                    planar(c * samples + i) = block(i * CHANNELS + c)
                Next
            Next
            ' The previous block in m_Buffer is overwritten.
            Marshal.Copy(planar, 0, m_Buffer, planar.Length)
            d.Data = m_Buffer
            d.SampleRate = SAMPLE_RATE
            d.Channels = CHANNELS
            d.Samples = samples
            Return AudioCaptureResult.Completed
        End Function

        Public Overrides Sub Dispose()
            If m_Queue <> IntPtr.Zero Then
                ' The queue is stopped and disposed immediately; zeroing m_Queue makes a second
                ' Dispose skip this.
                AudioQueueStop(m_Queue, True)
                AudioQueueDispose(m_Queue, True)
                m_Queue = IntPtr.Zero
            End If
            If m_Buffer <> IntPtr.Zero Then
                Marshal.FreeHGlobal(m_Buffer)
                m_Buffer = IntPtr.Zero
            End If
        End Sub

    End Class

#Region "AudioToolbox"

    Private Const AUDIO_TOOLBOX As String = "/System/Library/Frameworks/AudioToolbox.framework/AudioToolbox"

    ''' <summary>
    ''' This is the Cdecl signature that AudioToolbox uses to call the input callback.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Sub AudioQueueInputCallback(userData As IntPtr, aq As IntPtr, buffer As IntPtr, startTime As IntPtr, packets As UInteger, packetDescs As IntPtr)

    ''' <summary>
    ''' The fields follow the native order and add up to 40 bytes, with mReserved left at 0.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure AudioStreamBasicDescription
        Public mSampleRate As Double
        Public mFormatID As UInteger
        Public mFormatFlags As UInteger
        Public mBytesPerPacket As UInteger
        Public mFramesPerPacket As UInteger
        Public mBytesPerFrame As UInteger
        Public mChannelsPerFrame As UInteger
        Public mBitsPerChannel As UInteger
        Public mReserved As UInteger
    End Structure

    ''' <summary>
    ''' Passing the format ByRef hands AudioToolbox a pointer to the structure, and outAQ receives
    ''' the new queue.
    ''' </summary>
    <DllImport(AUDIO_TOOLBOX)>
    Private Shared Function AudioQueueNewInput(ByRef inFormat As AudioStreamBasicDescription, inCallbackProc As AudioQueueInputCallback, inUserData As IntPtr, inCallbackRunLoop As IntPtr, inCallbackRunLoopMode As IntPtr, inFlags As UInteger, ByRef outAQ As IntPtr) As Integer
    End Function

    <DllImport(AUDIO_TOOLBOX)>
    Private Shared Function AudioQueueAllocateBuffer(inAQ As IntPtr, inBufferByteSize As UInteger, ByRef outBuffer As IntPtr) As Integer
    End Function

    <DllImport(AUDIO_TOOLBOX)>
    Private Shared Function AudioQueueEnqueueBuffer(inAQ As IntPtr, inBuffer As IntPtr, inNumPacketDescs As UInteger, inPacketDescs As IntPtr) As Integer
    End Function

    <DllImport(AUDIO_TOOLBOX)>
    Private Shared Function AudioQueueStart(inAQ As IntPtr, inStartTime As IntPtr) As Integer
    End Function

    <DllImport(AUDIO_TOOLBOX)>
    Private Shared Function AudioQueueStop(inAQ As IntPtr, inImmediate As Boolean) As Integer
    End Function

    <DllImport(AUDIO_TOOLBOX)>
    Private Shared Function AudioQueueDispose(inAQ As IntPtr, inImmediate As Boolean) As Integer
    End Function

#End Region

End Class
