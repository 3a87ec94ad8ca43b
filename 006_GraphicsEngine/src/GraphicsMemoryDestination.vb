' Captures rendered frames into a fixed pool of device surfaces so another thread can read their
' pixels. On the rendering side, FrameRendered takes a free surface from the write queue, copies
' the render target into it, moves it to the read queue and signals the ready event. If no surface
' is free, the frame is dropped. The reader calls Lock, which blocks until a surface is ready and
' maps it, and then Unlock, which unmaps the surface and returns it to the write queue. Each queue
' is guarded by locking on itself, and the reader can hold only one surface at a time.
Imports System.Threading

Public Class GraphicsMemoryDestination
    Inherits GraphicsDestination

    Private m_LocalSurfaces() As GraphicsSurface
    Private m_WriteQueue As Queue(Of GraphicsSurface) = New Queue(Of GraphicsSurface)()
    Private m_ReadQueue As Queue(Of GraphicsSurface) = New Queue(Of GraphicsSurface)()
    Private m_Context As GraphicsContext
    Private m_Size As GraphicsSize
    ''' <summary>
    ''' Auto-reset, so one Set releases one wait; GetSurface loops on the queue count because
    ''' several enqueues may collapse into one signal.
    ''' </summary>
    Private m_ReadyEvent As AutoResetEvent = New AutoResetEvent(False)

    Private m_CurrentSurface As GraphicsSurface

    Protected Overrides Sub DisposeInternal()
        If m_LocalSurfaces IsNot Nothing Then
            For Each s As GraphicsSurface In m_LocalSurfaces
                If s IsNot Nothing Then
                    s.Dispose()
                End If
            Next
            m_LocalSurfaces = Nothing
        End If

        If m_WriteQueue IsNot Nothing Then
            m_WriteQueue.Clear()
        End If
        If m_ReadQueue IsNot Nothing Then
            m_ReadQueue.Clear()
        End If

        If m_ReadyEvent IsNot Nothing Then
            m_ReadyEvent.Close()
            m_ReadyEvent = Nothing
        End If

        m_CurrentSurface = Nothing
        m_Context = Nothing

        MyBase.DisposeInternal()
    End Sub

    Public Overrides Sub FrameRendered(ByVal rt As GraphicsRenderTarget)
        ' Builds the pool on the first call, before any surface can be dequeued below.
        CreateSurface(rt)

        Dim cdf As GraphicsSurface = Nothing
        SyncLock m_WriteQueue
            If m_WriteQueue.Count > 0 Then
                cdf = m_WriteQueue.Dequeue()
            End If
        End SyncLock

        ' Nothing here means every pooled surface is either waiting for the reader or held by it,
        ' so this frame is skipped.
        If cdf IsNot Nothing Then
            m_Context.CopySurface(rt.Surface, cdf)

            SyncLock m_ReadQueue
                m_ReadQueue.Enqueue(cdf)
            End SyncLock
            m_ReadyEvent.Set()
        End If
    End Sub

    Public Sub New(ByVal dev As GraphicsDevice)
        MyBase.New(dev)

        m_Context = dev.GetContext()
    End Sub

    Private Sub CreateSurface(ByVal rt As GraphicsRenderTarget)
        ' Runs once: the size of the first render target is kept, and later frames are copied into
        ' surfaces of that size.
        If m_Size = GraphicsSize.Empty Then
            m_Size = rt.Surface.Size
            ' An upper bound of 4 gives five surfaces, indices 0 to 4, and all of them start as
            ' free in the write queue.
            m_LocalSurfaces = New GraphicsSurface(4) {}

            For Z As Integer = 0 To m_LocalSurfaces.Length - 1
                Dim p As GraphicsSurfaceProperties = New GraphicsSurfaceProperties()
                p.Size = m_Size
                p.Type = GraphicsSurfaceType.Read

                m_LocalSurfaces(Z) = m_Device.CreateSurface(p)

                SyncLock m_WriteQueue
                    m_WriteQueue.Enqueue(m_LocalSurfaces(Z))
                End SyncLock
            Next
        End If
    End Sub

    Public ReadOnly Property ReadyCount() As Integer
        Get
            Return m_ReadQueue.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing only when the read queue was emptied between the wait and the dequeue;
    ''' otherwise the caller must call Unlock to unmap the surface and recycle it.
    ''' </summary>
    Public Function [Lock]() As GraphicsData
        GetSurface()

        If m_CurrentSurface IsNot Nothing Then
            Dim p As IntPtr = m_CurrentSurface.Lock()
            Return New GraphicsData() With {.Size = m_CurrentSurface.Size, .Stride = m_CurrentSurface.Stride, .Data = p}
        Else
            Return Nothing
        End If
    End Function

    Public Sub Unlock()
        If m_CurrentSurface IsNot Nothing Then
            m_CurrentSurface.Unlock()

            ReturnSurface()
        End If
    End Sub

    Public Function GetSurface() As GraphicsSurface
        If m_CurrentSurface IsNot Nothing Then
            ' Holding a surface between Lock and Unlock makes a second Lock or GetSurface fail
            ' here.
            Throw New GraphicsException("Already locked")
        End If

        ' Checked outside the lock here and checked again under the lock below.
        While m_ReadQueue.Count = 0
            m_ReadyEvent.WaitOne()
        End While

        SyncLock m_ReadQueue
            If m_ReadQueue.Count > 0 Then
                m_CurrentSurface = m_ReadQueue.Dequeue()
            End If
        End SyncLock

        Return m_CurrentSurface
    End Function

    ''' <summary>
    ''' Puts the held surface back in the free pool so FrameRendered can reuse it; does nothing when
    ''' none is held.
    ''' </summary>
    Public Sub ReturnSurface()
        If m_CurrentSurface IsNot Nothing Then
            SyncLock m_WriteQueue
                m_WriteQueue.Enqueue(m_CurrentSurface)
            End SyncLock

            m_CurrentSurface = Nothing
        End If
    End Sub
End Class
