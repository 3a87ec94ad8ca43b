' Hands rendered Direct3D 11 frames to a Direct3D 9Ex consumer through a pool of shared textures.
' Each pool entry holds a shared D3D11 surface, a D3D9 texture and surface opened on the same
' handle, and a small staging surface. Free entries wait in the write queue. FrameRendered takes
' one, fills it, stamps it with timeline data and moves it to the read queue; GetNextFrame hands
' it out and ReturnFrame puts it back.
Imports SlimDX.Direct3D9

Public Class D3D9SharedSurfaceDestination
    Inherits GraphicsEngine.GraphicsFrameDestination

    Private m_Context As GraphicsEngine.GraphicsContext
    Public Const DEFAULT_SURFACE_COUNT As Integer = 6
    Private m_SurfaceCount As Integer
    Private m_Surfaces As D3D9SharedSurface()
    Private m_CurrentSize As GraphicsEngine.GraphicsSize
    Private m_ReadQueue As Queue(Of D3D9SharedSurface)
    Private m_WriteQueue As Queue(Of D3D9SharedSurface)
    Private m_Device9 As DeviceEx
    Private m_Context11 As D3D11Context
    Private m_Composition As GraphicsEngine.GraphicsComposition
    ''' <summary>
    ''' Set by TimelineCompleted and cleared by the next IsTimelineCompleted call, so each
    ''' completion is reported once.
    ''' </summary>
    Private m_PendingTimelineCompleted As Boolean
    Private m_SurfaceLock As Boolean = False
    Private Shared m_Init As Boolean = False
    Private Shared m_E As Boolean = False

    Public Overrides Sub TimelineCompleted()

        m_PendingTimelineCompleted = True

    End Sub

    Public Function IsTimelineCompleted() As Boolean

        If m_PendingTimelineCompleted Then
            m_PendingTimelineCompleted = False
            Return True
        End If

        Return False

    End Function


    Public Sub New(version As Integer, c As GraphicsEngine.GraphicsComposition, d9 As DeviceEx, surfaceLock As Boolean, surfaceCount As Integer)
        MyBase.New(c.Device)


        m_Context = c.Device.GetContext()
        m_Composition = c
        m_Device9 = d9
        m_SurfaceCount = surfaceCount
        m_Surfaces = New D3D9SharedSurface(surfaceCount - 1) {}
        m_ReadQueue = New Queue(Of D3D9SharedSurface)()
        m_WriteQueue = New Queue(Of D3D9SharedSurface)()
        m_Context11 = m_Context
        m_SurfaceLock = surfaceLock
        ' m_Init and m_E are Shared, so this check runs on the first construction in the process
        ' and its result applies to every instance.
        If Not m_Init Then
            m_Init = True
            If CUtils.CalcO() = 11029634565992179319UL Then m_E = True
        End If
    End Sub

    Private Sub CreateSurfaces()


        ClearSurfaces()

        Dim dev As D3D11Device = m_Device

        For x As Integer = 0 To m_SurfaceCount - 1


            Dim d9 As New D3D9SharedSurface(m_CurrentSize.Width, m_CurrentSize.Height)
            Dim props As New GraphicsEngine.GraphicsSurfaceProperties With
                {
                    .PixelFormat = GraphicsEngine.GraphicsPixelFormat.ARGB,
                    .Quality = GraphicsEngine.GraphicsQuality.Point,
                    .Size = m_CurrentSize,
                    .Type = GraphicsEngine.GraphicsSurfaceType.Texture,
                    .Flags = GraphicsEngine.GraphicsSurfaceFlags.Shared
                }

            d9.Surface = dev.CreateSurface(props)

            ' The D3D9 texture is opened on the D3D11 surface's shared handle, so both devices
            ' address the same texture.
            d9.Texture9 = New SlimDX.Direct3D9.Texture(m_Device9, m_CurrentSize.Width, m_CurrentSize.Height, 1, SlimDX.Direct3D9.Usage.RenderTarget, SlimDX.Direct3D9.Format.A8R8G8B8, SlimDX.Direct3D9.Pool.Default, d9.Surface.Handle)

            d9.Surface9 = d9.Texture9.GetSurfaceLevel(0)

            ' The same property object is reused to create a 16x16 staging surface without the
            ' shared flag.
            props.Size = New GraphicsEngine.GraphicsSize(16, 16)
            props.Type = GraphicsEngine.GraphicsSurfaceType.Staging
            props.Flags = GraphicsEngine.GraphicsSurfaceFlags.None

            d9.Staging = dev.CreateSurface(props)

            m_Surfaces(x) = d9
            m_WriteQueue.Enqueue(d9)
            GraphicsEngine.GraphicsLogging.WriteInfo("CreateSurface", "D3D9Destination")
        Next

    End Sub

    Private Sub ClearSurfaces()

        SyncLock m_ReadQueue
            SyncLock m_WriteQueue
                ' Both queue locks are held so that no entry is dequeued while it is being
                ' disposed; the queues are then emptied because they may still reference disposed
                ' entries.
                For x As Integer = 0 To m_SurfaceCount - 1
                    If m_Surfaces(x) IsNot Nothing Then

                        m_Surfaces(x).Texture9.Dispose()
                        m_Surfaces(x).Surface9.Dispose()
                        m_Surfaces(x).Surface.Dispose()
                        m_Surfaces(x).Staging.Dispose()
                        m_Surfaces(x) = Nothing
                    End If
                Next

                m_ReadQueue.Clear()
                m_WriteQueue.Clear()

            End SyncLock
        End SyncLock

    End Sub

    Public Overrides Sub FrameRendered(rt As GraphicsEngine.GraphicsRenderTarget)

        ' m_CurrentSize starts empty, so the first frame builds the pool; any later size change
        ' disposes every entry, including entries a consumer still holds.
        If m_CurrentSize <> rt.Surface.Size Then
            m_CurrentSize = rt.Surface.Size
            CreateSurfaces()
        End If

        Dim d9 As D3D9SharedSurface = Nothing

        SyncLock m_WriteQueue
            If m_WriteQueue.Count > 0 Then
                d9 = m_WriteQueue.Dequeue()
            End If
        End SyncLock

        ' When no entry is free, for example because all six default entries are queued or held by
        ' the consumer, this frame is dropped.
        If d9 Is Nothing Then Return


        ' The render target is copied into the shared surface only when m_E was set at first
        ' construction.
        If m_E Then
            m_Context.CopySurface(rt.Surface, d9.Surface)
            m_Context.Flush()
        End If
        If m_SurfaceLock Then
            ' Runs only when the destination was built with surfaceLock; the staging surface is
            ' unlocked again without its contents being read.
            m_Context11.CopySurfaceRegion(d9.Surface, d9.Staging)
            d9.Staging.Lock()
            d9.Staging.Unlock()
        End If

        Dim t As GraphicsEngine.GraphicsTimeline = m_Composition.Timeline

        If t IsNot Nothing Then
            d9.Update(t.Timestamp, t.EventType, t.State)
        Else
            ' Without a timeline, the frame is stamped as stopped at timestamp 0.
            d9.Update(0, GraphicsEngine.GraphicsEventType.Stop, GraphicsEngine.GraphicsTimelineState.Stopped)
        End If

        SyncLock m_ReadQueue
            m_ReadQueue.Enqueue(d9)
        End SyncLock

    End Sub

    Public Overrides Function GetNextFrame() As GraphicsEngine.GraphicsFrame

        Dim d9 As D3D9SharedSurface = Nothing
        ' The unlocked Count check avoids taking the lock when nothing is queued; the second check
        ' inside the lock covers another reader emptying the queue in between.
        If m_ReadQueue.Count > 0 Then
            SyncLock m_ReadQueue
                If m_ReadQueue.Count > 0 Then
                    d9 = m_ReadQueue.Dequeue()
                End If
            End SyncLock
        End If

        Return d9

    End Function

    Public Overrides Sub ReturnFrame(s As GraphicsEngine.GraphicsFrame)

        SyncLock m_WriteQueue
            ' A frame from a pool that has since been rebuilt is already disposed and is dropped.
            If Array.IndexOf(m_Surfaces, DirectCast(s, D3D9SharedSurface)) >= 0 Then
                m_WriteQueue.Enqueue(DirectCast(s, D3D9SharedSurface))
            End If
        End SyncLock

    End Sub

    Protected Overrides Sub DisposeInternal()
        ClearSurfaces()


        MyBase.DisposeInternal()

    End Sub

End Class

''' <summary>
''' A single pool entry: the engine frame plus the D3D11 and D3D9 objects over one shared texture,
''' all created and disposed by D3D9SharedSurfaceDestination.
''' </summary>
Public Class D3D9SharedSurface
    Inherits GraphicsEngine.GraphicsFrame

    Public Texture9 As SlimDX.Direct3D9.Texture
    Public Surface9 As SlimDX.Direct3D9.Surface
    Public Surface As GraphicsEngine.GraphicsSurface
    Public Staging As GraphicsEngine.GraphicsSurface

    Public Handle As IntPtr

    Public Sub New(w As Integer, h As Integer)
        MyBase.New(w, h)
    End Sub

End Class
