' Shows each rendered frame in a window by drawing the render target's surface as a textured plane
' onto a swap chain, letterboxed to 16:9. The constructor builds the plane model and calls
' SetDimensions. The swap chain's SizeChanged event reruns SetDimensions before relaying
' SizeChanged, so the plane's size and location follow the window's client area. FrameRendered
' then composes the plane over a dark gray background and presents it.
Imports System

Public Class GraphicsSwapChainDestination
    Inherits GraphicsDestination


    Protected m_Window As GraphicsWindow
    Protected WithEvents m_SwapChain As GraphicsSwapChain

    Protected m_Context As GraphicsContext
    Protected m_Composition As GraphicsCompositionBase
    Protected m_Model As GraphicsModelProperties


    Public Event SizeChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New(ByVal dev As GraphicsDevice, ByVal w As GraphicsWindow)
        MyBase.new(dev)

        m_Window = w
        m_SwapChain = dev.CreateSwapChain(w)

        m_Context = m_Device.GetContext
        m_Composition = New GraphicsCompositionBase(m_Device)

        m_Model = New GraphicsModelProperties
        With m_Model
            .Opacity = 1.0F
            .Transform = New GraphicsTransform(m_Composition)
            .Location = New GraphicsVector(0, 0, 0)
            .Perspective = GraphicsPerspective.Offset

            .Buffer = m_Device.CreateVertexBuffer(GraphicsVertexBufferResource.CreatePlane)
        End With

        ' Setup the positioning
        SetDimensions()
    End Sub

    Private Sub SetDimensions()
        Dim r As GraphicsSize
        Dim cs As GraphicsSize
        Dim rAspect As Single
        Const cAspect As Single = 16.0F / 9.0F
        Dim [dim] As GraphicsSize = GraphicsSize.Empty
        Dim loc As GraphicsVector2 = GraphicsVector2.Zero

        ' Resize the composition
        m_Composition.Resize(m_Window.ClientSize)

        ' Figure out the aspect ratio between the control and the parent form
        cs = m_Window.ClientSize
        rAspect = cs.Width / cs.Height

        ' A window wider than 16:9 fills the height and pads left and right: a 1920x800 client
        ' gives aspect 2.4, a plane 800/9*16 ≈ 1422.2 wide, and X = (1920-1422.2)/2 ≈ 248.9.
        ' Narrower windows fill the width and pad top and bottom instead.
        If rAspect >= cAspect Then
            ' Get the best dimensions 
            [dim].Height = cs.Height
            [dim].Width = (cs.Height / 9 * 16)

            ' Patch the location
            loc.Y = 0
            loc.X = (cs.Width - [dim].Width) / 2
        Else
            ' Get the best dimensions 
            [dim].Width = cs.Width
            [dim].Height = (cs.Width / 16 * 9)

            ' Patch the location
            loc.X = 0
            loc.Y = (cs.Height - [dim].Height) / 2
        End If

        ' Set the size/location
        m_Model.Dimensions = New GraphicsVector([dim].Width, [dim].Height, 0)
        m_Model.Location = New GraphicsVector(loc.X, loc.Y, 0)
    End Sub

    ''' <summary>
    ''' When the plane spans the full client width, the ratio comes from the widths; otherwise it
    ''' comes from the heights. For example, a 1280x720 render target in a 1920x800 window gives
    ''' 800/720 ≈ 1.11.
    ''' </summary>
    Public Function GetZoomRatio(ByVal rtSize As GraphicsSize) As Single
        ' Height is matched on width, not on height
        If m_Model.Dimensions.X = m_Window.ClientSize.Width Then
            Return (m_Window.ClientSize.Width / rtSize.Width)
        End If
        Return (m_Window.ClientSize.Height / rtSize.Height)

    End Function

    Private Sub m_SwapChain_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_SwapChain.SizeChanged
        ' Setup the location
        SetDimensions()

        ' Relay
        RaiseEvent SizeChanged(Me, e)
    End Sub

    Public ReadOnly Property Window() As GraphicsWindow
        Get
            Return m_Window
        End Get
    End Property

    Public Overrides Sub FrameRendered(ByVal rt As GraphicsRenderTarget)
        Dim srt As GraphicsRenderTarget

        ' Get the swap chain's render target
        srt = m_SwapChain.GetRenderTarget

        ' Start the drawing context for this render target
        srt.BackgroundColor = ColorF.DarkerGray
        m_Context.BeginCompose(srt)
        ' The surface is rebound on every frame, so the plane always shows the render target
        ' passed in most recently.
        m_Model.Surface = rt.Surface
        m_Context.DrawModel(m_Model)
        m_Context.EndCompose()

        ' Present the swap chain's buffer
        m_SwapChain.Present()
    End Sub

    ''' <summary>
    ''' Releases the vertex buffer, transform, composition and swap chain that the constructor
    ''' created; the context came from the device and is not disposed here.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()

        m_Window = Nothing
        If Not m_Model.Buffer Is Nothing Then
            m_Model.Buffer.Dispose()
            m_Model.Buffer = Nothing
        End If
        If Not m_Model.Transform Is Nothing Then
            m_Model.Transform.Dispose()
            m_Model.Transform = Nothing
        End If
        If Not m_Composition Is Nothing Then
            m_Composition.Dispose()
            m_Composition = Nothing
        End If
        If Not m_SwapChain Is Nothing Then
            m_SwapChain.Dispose()
            m_SwapChain = Nothing
        End If
        
        MyBase.DisposeInternal()
    End Sub
End Class
