''' <summary>
''' Decodes compressed video frames on a background thread into uncompressed UYVY frames taken from
''' one of two pools: full size, or one eighth of each dimension for preview. WriteFrame queues a
''' compressed frame with an extra reference and signals the thread. DecodeProc pairs each queued
''' frame with a free pool frame, runs it through the native codec instance, and moves the result to
''' the read queue, where ReadFrame hands it out. Both queues are shared by the caller and the
''' decode thread, so each is locked on itself. DisposeInternal stops the thread before it frees the
''' queued frames, the pools and the native instance.
''' </summary>
Public Class VCVMXDecoder
    Inherits VCVideoDecoderBase

    ''' <summary>
    ''' Output pools for full-size and preview frames. DecodeProc takes one free frame, from the
    ''' pool that matches the current mode, for each compressed frame.
    ''' </summary>
    Private m_Pool As MFFramePool
    Private m_PreviewPool As MFFramePool
    ''' <summary>
    ''' Native codec handle, created in the constructor and destroyed only in DisposeInternal.
    ''' </summary>
    Private m_Instance As IntPtr
    Private m_Size As VCSize
    Private m_Stride As Integer
    Private m_Length As Integer
    Private m_PreviewSize As VCSize
    Private m_PreviewStride As Integer
    Private m_PreviewLength As Integer
    Private m_Thread As VCThread
    ''' <summary>
    ''' Compressed frames waiting to be decoded. Each one holds the reference that WriteFrame added.
    ''' </summary>
    Private m_DecodeQueue As Queue(Of VCFrame) = New Queue(Of VCFrame)
    ''' <summary>
    ''' Decoded frames waiting for ReadFrame; ownership of each passes to whoever reads it.
    ''' </summary>
    Private m_ReadQueue As Queue(Of VCFrame) = New Queue(Of VCFrame)
    Private m_ReadQueueReady As Threading.AutoResetEvent = New Threading.AutoResetEvent(False)
    Private m_PreviewMode As Boolean
    ''' <summary>
    ''' Sizes the pools and also caps the decode queue; WriteFrame refuses frames once the queue
    ''' holds this many.
    ''' </summary>
    Private m_PoolSize As Integer = 0

    ''' <summary>
    ''' Throws VCException if the native instance cannot be created. The thread starts last because
    ''' DecodeProc uses both pools.
    ''' </summary>
    Sub New(sz As VCSize, interval As Integer, poolSize As Integer)
        m_Instance = vMixVideoCodec.CodecUnmanaged.CodecCreate(sz.Width, sz.Height, 99, 0, True)
        If m_Instance = IntPtr.Zero = True Then Throw New VCException("Could not create vMix Video Codec instance.")
        m_Size = sz
        ' UYVY packs two pixels into four bytes, so each row takes width*2 bytes. For 1920x1080
        ' the stride is 3840 and the length is 4,147,200.
        m_Stride = sz.Width * 2
        m_Length = m_Stride * sz.Height
        m_PoolSize = poolSize
        m_Pool = New MFFramePool(m_Length, poolSize, New VCVideoInfo(0, VCVideoFormat.UYVY, m_Size, interval, New Integer() {m_Stride}, New VCRectangle(0, 0, m_Size)))
        ' The right shift divides each dimension by eight, rounding down: 1920x1080 gives 240x135,
        ' stride 480 and length 64,800.
        m_PreviewSize.Width = sz.Width >> 3
        m_PreviewSize.Height = sz.Height >> 3
        m_PreviewStride = m_PreviewSize.Width * 2
        m_PreviewLength = m_PreviewStride * m_PreviewSize.Height
        m_PreviewPool = New MFFramePool(m_Length, poolSize, New VCVideoInfo(0, VCVideoFormat.UYVY, m_PreviewSize, interval, New Integer() {m_PreviewStride}, New VCRectangle(0, 0, m_PreviewSize)))

        m_Thread = New VCThread()
        m_Thread.StartThread(AddressOf DecodeProc, Nothing)

    End Sub

    Public Sub SetPreviewMode(m As Boolean)
        m_PreviewMode = m
    End Sub

    Private Sub DecodeProc()
        ' Blocks until WriteFrame first calls SetDataReady; later loop iterations do not wait here
        ' again.
        m_Thread.WaitForData()
        While m_Thread.IsThreadExited = False
            ' The mode is read once per frame, so the pool, the decode call and the length stay
            ' consistent if SetPreviewMode changes it mid-frame.
            Dim preview = m_PreviewMode
            Dim f = If(preview, m_PreviewPool.GetFrame(), m_Pool.GetFrame())
            If f IsNot Nothing Then
                Try
                    Dim vmxFrame As VCFrame = Nothing
                    SyncLock m_DecodeQueue
                        If m_DecodeQueue.Count > 0 Then vmxFrame = m_DecodeQueue.Dequeue
                    End SyncLock
                    ' When no compressed frame is queued the loop ends, and the Finally below
                    ' still releases f.
                    If vmxFrame Is Nothing = True Then Exit While
                    Dim decodeSuccess = False
                    Try
                        Dim b = vmxFrame.GetBuffer(0)
                        Dim p = b.LockBuffer
                        If p <> IntPtr.Zero Then
                            Dim len = b.CurrentLength
                            Dim err = 0
                            If len > 0 Then
                                Try
                                    ' Loads the compressed bytes into the codec; a nonzero result
                                    ' drops this frame through the Catch.
                                    err = vMixVideoCodec.CodecUnmanaged.CodecLoadFrom(m_Instance, p, len)
                                    If err <> 0 Then Throw New Exception("Failed decoding frame: " & err)
                                    Dim b2 = f.GetBuffer(0)
                                    Dim p2 = b2.LockBuffer
                                    Try
                                        If preview Then
                                            err = vMixVideoCodec.CodecUnmanaged.CodecDecodePreviewUYVY(m_Instance, p2, m_PreviewStride)
                                        Else
                                            err = vMixVideoCodec.CodecUnmanaged.CodecDecodeUYVY(m_Instance, p2, m_Stride)
                                        End If
                                        If err <> 0 Then Throw New Exception("Failed decoding frame: " & err)
                                    Finally
                                        b2.UnlockBuffer()
                                    End Try
                                    ' The length is set only after a successful decode, using the
                                    ' size for the mode that was decoded.
                                    b2.SetCurrentLength(If(preview, m_PreviewLength, m_Length))
                                    f.Timestamp = vmxFrame.Timestamp
                                    f.Duration = vmxFrame.Duration
                                    decodeSuccess = True
                                Finally
                                    b.UnlockBuffer()
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                        ' A frame that cannot be decoded is dropped and decoding continues.
                    Finally
                        ' Releases the reference WriteFrame added, whether or not decoding worked.
                        vmxFrame.Release()
                    End Try
                    If decodeSuccess = True Then
                        SyncLock m_ReadQueue
                            m_ReadQueue.Enqueue(f)
                        End SyncLock
                        ' Clearing f hands the frame over to the read queue, so the outer Finally
                        ' does not release it.
                        f = Nothing
                        m_ReadQueueReady.Set()
                    End If
                Finally
                    If f IsNot Nothing Then f.Release()
                End Try
            Else
                ' No free pool frame is available; the loop polls again after 2 ms instead of
                ' blocking.
                Threading.Thread.Sleep(2)
            End If
        End While
    End Sub

    ''' <summary>
    ''' The thread is disposed first so DecodeProc no longer touches the queues, pools or codec
    ''' while they are freed.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_Thread IsNot Nothing Then
            m_Thread.Dispose()
            m_Thread = Nothing
        End If
        SyncLock m_DecodeQueue
            While m_DecodeQueue.Count > 0
                m_DecodeQueue.Dequeue().Release()
            End While
        End SyncLock
        SyncLock m_ReadQueue
            While m_ReadQueue.Count > 0
                m_ReadQueue.Dequeue().Release()
            End While
        End SyncLock
        If m_Pool IsNot Nothing Then
            m_Pool.Dispose()
            m_Pool = Nothing
        End If
        If m_PreviewPool IsNot Nothing Then
            m_PreviewPool.Dispose()
            m_PreviewPool = Nothing
        End If
        If m_Instance <> IntPtr.Zero = True Then vMixVideoCodec.CodecUnmanaged.CodecDestroy(m_Instance)
        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' Compressed input uses plain MFFrames of the requested length, not frames from the pools.
    ''' </summary>
    Public Overrides Function CreateFrame(len As Integer) As VCFrame
        Return New MFFrame(len, Nothing)
    End Function

    ''' <summary>
    ''' When the queue is full it returns False without taking a reference; with a pool size of zero
    ''' that happens on every call. The caller keeps ownership and may retry.
    ''' </summary>
    Public Overrides Function WriteFrame(f As VCFrame) As Boolean
        SyncLock m_DecodeQueue
            If m_DecodeQueue.Count < m_PoolSize Then
                f.AddRef()
                m_DecodeQueue.Enqueue(f)
                m_Thread.SetDataReady()
                Return True
            End If
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Does not block: it returns False when no decoded frame is ready. On True the caller owns the
    ''' frame's reference and is responsible for releasing it.
    ''' </summary>
    Public Overrides Function ReadFrame(ByRef f As VCFrame) As Boolean
        SyncLock m_ReadQueue
            If m_ReadQueue.Count > 0 Then
                f = m_ReadQueue.Dequeue()
                Return True
            End If
        End SyncLock

        Return False
    End Function
End Class
