' Gives a GraphicsEngine render target a Direct3D 11 implementation in one of two modes. A
' non-proxy target draws straight into its surface and owns a 16-bit depth buffer whose sample
' count follows the quality. A proxy target, allowed only at HighestQuality, borrows a shared
' target of the same size and format from the device's HQ cache. Callers draw through
' GetActualRenderTarget and then call CompleteRenderTarget to copy the result into the surface.
' Masks follow the same borrow, draw and copy pattern, using a second cache and a private mask
' surface.
Imports SlimDX.Direct3D11
Imports SlimDX
Imports GraphicsEngine

Public Class D3D11RenderTarget
    Inherits GraphicsRenderTarget


    Private m_Device As D3D11Device

    Private m_DepthBuffer As Texture2D
    Private m_DepthView As DepthStencilView
    Private m_Proxy As Boolean
    Private m_MultiSampleRenderTarget As D3D11RenderTarget
    ''' <summary>
    ''' Maintained by D3D11RenderTargetCache: the number of current borrowers of this target, which
    ''' decides when the cache disposes it.
    ''' </summary>
    Friend ReferenceCount As Integer = 0
    Private m_DepthMemory As Long = 0
    Friend ReadOnly Property DepthView As DepthStencilView
        Get
            Return m_DepthView
        End Get
    End Property

    Private m_MaskRenderTarget As D3D11RenderTarget
    Private m_MaskSurface As D3D11Surface

    ReadOnly Property Proxy As Boolean
        Get
            Return m_Proxy
        End Get
    End Property
    ''' <summary>
    ''' Cached targets are shared by every proxy of the same size and format, so pan/zoom,
    ''' background colour and viewport size are copied across on each call to match this target's
    ''' current state.
    ''' </summary>
    Public Function GetActualRenderTarget() As D3D11RenderTarget
        If m_Proxy Then
            m_MultiSampleRenderTarget.SetPanZoom(PanZoom)
            m_MultiSampleRenderTarget.BackgroundColor = BackgroundColor
            m_MultiSampleRenderTarget.ViewPortSize = ViewPortSize
            Return m_MultiSampleRenderTarget
        Else
            Return Me
        End If
    End Function

    ''' <summary>
    ''' Does nothing for a non-proxy target, which has already drawn into its own surface.
    ''' </summary>
    Public Sub CompleteRenderTarget()
        If m_Proxy Then
            DirectCast(m_Device.GetContext, D3D11Context).CopyRenderTarget(m_MultiSampleRenderTarget, Surface)
        End If
    End Sub

    ''' <summary>
    ''' The mask target and mask surface are obtained together on the first call and kept until
    ''' disposal; the surface comes from CreateSurface, so it is single-sampled. GetMaskSurface
    ''' returns Nothing until this has run, and CompleteMask relies on it having run.
    ''' </summary>
    Public Function GetMaskRenderTarget() As D3D11RenderTarget
        If m_MaskRenderTarget Is Nothing Then
            m_MaskRenderTarget = m_Device.HQMaskTargets.GetRenderTarget(m_Surface.Size, m_Surface.Properties.PixelFormat)
            Dim prop As GraphicsSurfaceProperties = Nothing
            prop.Size = m_Surface.Size
            prop.PixelFormat = m_Surface.Properties.PixelFormat
            prop.Type = GraphicsSurfaceType.RenderTarget
            m_MaskSurface = DirectCast(m_Device.CreateSurface(prop), D3D11Surface)
        End If
        m_MaskRenderTarget.SetPanZoom(PanZoom)
        m_MaskRenderTarget.BackgroundColor = BackgroundColor
        m_MaskRenderTarget.ViewPortSize = ViewPortSize
        Return m_MaskRenderTarget
    End Function

    Public Function CompleteMask() As D3D11Surface
        DirectCast(m_Device.GetContext, D3D11Context).CopyRenderTarget(m_MaskRenderTarget, m_MaskSurface)
        Return m_MaskSurface
    End Function

    Public Function GetMaskSurface() As D3D11Surface
        Return m_MaskSurface

    End Function

    Public Sub New(dev As D3D11Device, s As D3D11Surface, ByVal q As GraphicsQuality, ByVal alphaType As GraphicsAlphaType, ByVal proxy As Boolean)
        MyBase.New(s, q, alphaType)
        ' Proxying is honoured only at HighestQuality, the one quality for which
        ' SampleDescriptionFromQuality can return more than one sample.
        If q <> GraphicsQuality.HighestQuality Then
            proxy = False
        End If
        m_Proxy = proxy
        m_Device = dev
        If Not proxy Then
            Dim dsdesc = New Texture2DDescription

            dsdesc.Width = s.Size.Width
            dsdesc.Height = s.Size.Height
            dsdesc.MipLevels = 1
            dsdesc.ArraySize = 1
            dsdesc.Format = DXGI.Format.D16_UNorm
            If proxy Then
                dsdesc.SampleDescription = dev.SampleDescriptionFromQuality(dsdesc.Format, GraphicsQuality.LowQuality)
            Else
                dsdesc.SampleDescription = dev.SampleDescriptionFromQuality(dsdesc.Format, q)
            End If
            ' Example: 1920x1080 with 8 samples counts 1920*1080*2*8 = 33,177,600 bytes.
            m_DepthMemory = s.Size.Width * s.Size.Height * 2 * dsdesc.SampleDescription.Count
            dsdesc.Usage = ResourceUsage.Default
            dsdesc.BindFlags = BindFlags.DepthStencil
            dsdesc.CpuAccessFlags = CpuAccessFlags.None
            dsdesc.OptionFlags = ResourceOptionFlags.None
            ' AddDisp hands the buffer and its view to the base class for disposal, so only their
            ' memory has to be removed here.
            m_DepthBuffer = New Texture2D(m_Device.Device, dsdesc)
            Dim ddesc = New DepthStencilViewDescription
            ddesc.Format = dsdesc.Format
            ddesc.Dimension = If(dsdesc.SampleDescription.Count > 1, DepthStencilViewDimension.Texture2DMultisampled, DepthStencilViewDimension.Texture2D)
            ddesc.MipSlice = 0
            m_DepthView = New DepthStencilView(m_Device.Device, m_DepthBuffer, ddesc)
            MyBase.AddDisp(m_DepthBuffer)
            MyBase.AddDisp(m_DepthView)
            m_Device.AddMemory(m_DepthMemory)
        Else
            ' A proxy creates no depth buffer of its own; the borrowed target is built non-proxy
            ' and so has one.
            m_MultiSampleRenderTarget = dev.HQRenderTargets.GetRenderTarget(s.Size, s.Properties.PixelFormat)
        End If

    End Sub

    ''' <summary>
    ''' A proxy returns its borrowed target to the cache instead of disposing it. Only a non-proxy
    ''' removes depth memory, matching where the constructor added it.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_MultiSampleRenderTarget IsNot Nothing Then
            m_Device.HQRenderTargets.ReturnRenderTarget(m_MultiSampleRenderTarget)
            m_MultiSampleRenderTarget = Nothing
        Else
            m_Device.RemoveMemory(m_DepthMemory)
        End If
        If m_MaskRenderTarget IsNot Nothing Then
            m_Device.HQMaskTargets.ReturnRenderTarget(m_MaskRenderTarget)
            m_MaskRenderTarget = Nothing
        End If
        If m_MaskSurface IsNot Nothing Then
            m_MaskSurface.Dispose()
            m_MaskSurface = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub

End Class
