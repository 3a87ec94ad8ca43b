Imports System.Threading

''' <summary>
''' Receives each rendered frame, redraws it at the fixed size given to the constructor, and keeps
''' the result as bytes for GetData.
''' </summary>
Public Class GraphicsScaledDestination
    Inherits GraphicsDestination

    Private m_Size As GraphicsSize
    Private m_System As GraphicsSurface
    Private m_RenderTarget As GraphicsSurface
    Private m_Context As GraphicsContext

    Private m_Data() As Byte
    Private m_WaitEvent As AutoResetEvent

    Public Sub New(ByVal dev As GraphicsDevice, ByVal sz As GraphicsSize)
        MyBase.New(dev)

        m_Size = sz

        m_Context = m_Device.GetContext
        m_WaitEvent = New AutoResetEvent(False)
        AddDisp(m_WaitEvent)
    End Sub

    ''' <summary>
    ''' Surfaces are created once, from the first frame's surface properties. Later frames reuse
    ''' them even if the source properties differ.
    ''' </summary>
    Private Sub CreateSurfaces(ByVal rt As GraphicsRenderTarget)
        If m_System Is Nothing Then
            Dim props As GraphicsSurfaceProperties = rt.Surface.Properties

            props.Size = m_Size
            props.Quality = GraphicsQuality.Low
            m_RenderTarget = m_Device.CreateSurface(props)
            AddDisp(m_RenderTarget)

            ' props still holds the size and low quality set above, so the read surface differs
            ' from the render target only in Type.
            props.Type = GraphicsSurfaceType.Read
            m_System = m_Device.CreateSurface(props)
            AddDisp(m_System)
        End If
    End Sub

    ''' <summary>
    ''' Waits up to 2000 ms only until the first frame lands. After that it returns the latest frame
    ''' at once. It returns Nothing on timeout.
    ''' </summary>
    Public Function GetData() As Byte()
        ' Are we waiting for processing, or are we waiting for the next frame to arrive?
        If m_Data Is Nothing Then m_WaitEvent.WaitOne(2000)

        ' Send back the buffer
        Return m_Data
    End Function

    Public Overrides Sub FrameRendered(ByVal rt As GraphicsRenderTarget)
        Dim bmp As GraphicsBitmapResource

        ' Create surfaces (if we need to)
        CreateSurfaces(rt)

        bmp = m_Device.CreateBitmap(rt.Surface)
        Using bmp
            Dim bp As GraphicsBitmapProperties

            ' Resize down
            m_Context.BeginRender(m_RenderTarget)

            ' Create bitmap properties for the surface
            bp = Nothing
            bp.Bitmap = bmp
            bp.Opacity = 1.0F
            ' Source and destination both span 0 to 1, so the whole frame is stretched over the
            ' whole smaller target.
            bp.Source = New GraphicsRectangleF(0.0F, 0.0F, 1.0F, 1.0F)
            bp.Destination = New GraphicsRectangleF(0.0F, 0.0F, 1.0F, 1.0F)

            m_Context.DrawBitmap(bp)
            m_Context.EndRender()

            '  Copy to system memory for quickness
            m_Context.CopySurface(m_RenderTarget, m_System)

            '  Setup the data into the buffer
            Using ms As New IO.MemoryStream
                m_System.ToStream(ms)
                ' A new array replaces m_Data each frame, so callers keep the one they already
                ' hold.
                m_Data = ms.ToArray
            End Using

            ' Signal
            m_WaitEvent.Set()
        End Using
    End Sub
End Class
