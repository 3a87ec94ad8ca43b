' Creates or wraps a Direct3D 11 texture and exposes it as a GraphicsEngine surface with the views
' its type needs. One constructor wraps an existing texture, as OpenShared does; the other derives
' a texture description from the surface properties and optional initial pixels. Both end in Init,
' which creates views, registers resources for disposal, reports memory to the device and reads a
' shared handle for exportable surfaces. Lock and Unlock give CPU access, and DisposeInternal
' removes the reported memory.
Imports SlimDX.Direct3D11
Imports GraphicsEngine
Imports SlimDX
Imports System.Threading

Public Class D3D11Surface
    Inherits GraphicsSurface


    Private m_Texture As Texture2D
    Protected m_Surface As SlimDX.DXGI.Surface
    Private m_RenderView As RenderTargetView
    Private m_ShaderView As ShaderResourceView
    Private m_Device As D3D11Device
    Private m_Proxy As Boolean = False
    Private m_MemorySize As Long

    Sub New(dev As D3D11Device, props As GraphicsSurfaceProperties, tx As Texture2D)
        MyBase.New(props)
        ' A wrapped texture is counted at 4 bytes per pixel, whatever its real format or sample
        ' count.
        m_MemorySize = props.Size.Width * props.Size.Height * 4
        Init(dev, tx, props.Type)
        m_Device = dev
    End Sub

    Sub New(dev As D3D11Device, props As GraphicsSurfaceProperties, proxy As Boolean, data As GraphicsData)
        MyBase.New(props)
        m_Device = dev
        m_Proxy = proxy
        Dim texDesc = New Texture2DDescription
        texDesc.Width = props.Size.Width
        texDesc.Height = props.Size.Height
        texDesc.ArraySize = 1
        ' ShaderResourceDynamic gets only the render-target binding, and Init gives it a render
        ' view but no shader view; types not named here get no binding.
        If props.Type = GraphicsSurfaceType.RenderTarget Then
            texDesc.BindFlags = BindFlags.RenderTarget + BindFlags.ShaderResource
        ElseIf props.Type = GraphicsSurfaceType.ShaderResourceDynamic Then
            texDesc.BindFlags = BindFlags.RenderTarget
        ElseIf props.Type = GraphicsSurfaceType.ShaderResource Then
            texDesc.BindFlags = BindFlags.ShaderResource
        Else
            texDesc.BindFlags = 0
        End If
        If props.Type = GraphicsSurfaceType.DX11Write Then
            texDesc.CpuAccessFlags = CpuAccessFlags.Write
        ElseIf props.Type = GraphicsSurfaceType.DX11Read Then
            texDesc.CpuAccessFlags = CpuAccessFlags.Read
        Else
            texDesc.CpuAccessFlags = CpuAccessFlags.None
        End If

        texDesc.MipLevels = 1
        texDesc.OptionFlags = ResourceOptionFlags.None
        ' Shared lets another device open the texture through the handle that Init reads.
        If props.Flags = GraphicsSurfaceFlags.Exportable Then
            texDesc.OptionFlags = ResourceOptionFlags.Shared
        End If
        If (props.PixelFormat = GraphicsPixelFormat.RGB16_Float) Then
            texDesc.Format = D3D11Device.Format64
        ElseIf (props.PixelFormat = GraphicsPixelFormat.BC3) Then
            texDesc.Format = D3D11Device.FormatBC3
            texDesc.BindFlags = BindFlags.ShaderResource
        Else
            texDesc.Format = D3D11Device.Format

        End If

        ' Only a non-proxy RenderTarget can be multisampled; proxies, shader resources and staging
        ' textures use one sample.
        If (props.Type = GraphicsSurfaceType.RenderTarget And Not proxy) Then
            texDesc.SampleDescription = dev.SampleDescriptionFromQuality(texDesc.Format, props.Quality)
        Else
            texDesc.SampleDescription = New DXGI.SampleDescription(1, 0)
        End If

        ' Bytes per sample are 8 for RGB16_Float, 1 for BC3 (16-byte blocks per 4x4 pixels) and 4
        ' otherwise. For example, 1920x1080 RGB16_Float at one sample is 16,588,800 bytes. Unbound
        ' textures keep m_MemorySize at 0, which AddMemory ignores.
        If texDesc.BindFlags <> BindFlags.None Then
            If props.PixelFormat = GraphicsPixelFormat.RGB16_Float Then
                m_MemorySize = m_Properties.Size.Width * m_Properties.Size.Height * 8 * texDesc.SampleDescription.Count
            ElseIf (props.PixelFormat = GraphicsPixelFormat.BC3) Then
                m_MemorySize = m_Properties.Size.Width * m_Properties.Size.Height * 1 * texDesc.SampleDescription.Count
            Else
                m_MemorySize = m_Properties.Size.Width * m_Properties.Size.Height * 4 * texDesc.SampleDescription.Count
            End If
        End If

        ' Staging usage is what allows CPU read or write mapping for DX11Read and DX11Write.
        If props.Type = GraphicsSurfaceType.DX11Read Or props.Type = GraphicsSurfaceType.DX11Write Then
            texDesc.Usage = ResourceUsage.Staging
        Else
            texDesc.Usage = ResourceUsage.Default
        End If
        Dim tx As Texture2D = Nothing
        ' Initial pixels are passed as a single subresource whose row pitch is data.Stride; with a
        ' zero pointer the texture is created without initial contents.
        If data.Data <> IntPtr.Zero Then
            Using dstm = New DataStream(data.Data, data.GetLength, True, True)
                Dim datab = New DataRectangle(data.Stride, dstm)
                tx = New Texture2D(dev.Device, texDesc, datab)
            End Using
        Else
            tx = New Texture2D(dev.Device, texDesc)
        End If

        Init(dev, tx, props.Type)
    End Sub

    ''' <summary>
    ''' When called from the wrapping constructor, m_Device is not yet assigned, so only the dev
    ''' argument is used here.
    ''' </summary>
    Private Sub Init(dev As D3D11Device, tx As Texture2D, t As GraphicsSurfaceType)
        m_Texture = tx
        MyBase.AddDisp(m_Texture)
        m_Surface = m_Texture.AsSurface
        MyBase.AddDisp(m_Surface)
        If (t = GraphicsSurfaceType.RenderTarget Or t = GraphicsSurfaceType.ShaderResourceDynamic) Then
            m_RenderView = New RenderTargetView(DirectCast(dev, D3D11Device).Device, m_Texture)
            AddDisp(m_RenderView)
        End If
        If (t = GraphicsSurfaceType.RenderTarget Or t = GraphicsSurfaceType.ShaderResource) Then
            m_ShaderView = New ShaderResourceView(DirectCast(dev, D3D11Device).Device, m_Texture)
            AddDisp(m_ShaderView)
        End If
        dev.AddMemory(m_MemorySize)


        If m_Properties.Flags = GraphicsSurfaceFlags.Exportable Then
            Using res = New DXGI.Resource(tx)
                m_Handle = res.SharedHandle
            End Using
        End If
    End Sub

    Friend ReadOnly Property RenderView As RenderTargetView
        Get
            Return m_RenderView
        End Get
    End Property

    Friend ReadOnly Property ShaderView As ShaderResourceView
        Get
            Return m_ShaderView
        End Get
    End Property
    Friend ReadOnly Property Device As D3D11Device
        Get
            Return m_Device
        End Get
    End Property
    ReadOnly Property Texture As Texture2D
        Get
            Return m_Texture
        End Get
    End Property
    ''' <summary>
    ''' DX11Read maps subresource 0 through the immediate context while holding the context's
    ''' SyncRoot; every other type maps the DXGI surface for writing. m_Stride receives the row
    ''' pitch, which can be wider than width times bytes per pixel.
    ''' </summary>
    Public Overrides Function Lock() As IntPtr
        If m_Properties.Type = GraphicsSurfaceType.DX11Read Then
            SyncLock m_Device.GetContext.SyncRoot
                Dim dd As DataBox = m_Device.Context.MapSubresource(m_Texture, 0, 0, MapMode.Read, Nothing)
                m_Stride = dd.RowPitch
                Return dd.Data.DataPointer
            End SyncLock
        Else
            Dim dd As DataRectangle = m_Surface.Map(DXGI.MapFlags.Write)
            m_Stride = dd.Pitch
            Return dd.Data.DataPointer
        End If
    End Function
    ''' <summary>
    ''' Must mirror Lock: DX11Read unmaps through the context, and every other type unmaps through
    ''' the surface.
    ''' </summary>
    Public Overrides Sub Unlock()
        If m_Properties.Type = GraphicsSurfaceType.DX11Read Then
            SyncLock m_Device.GetContext.SyncRoot
                m_Device.Context.UnmapSubresource(m_Texture, 0)
            End SyncLock
        Else
            m_Surface.Unmap()
        End If
    End Sub
    Public Overrides Sub ToStream(s As System.IO.Stream)
        WPFHelper.SaveSurfaceToStream(Me, s)
    End Sub

    ''' <summary>
    ''' Memory is removed before the base releases the texture, and any exception from this
    ''' bookkeeping is ignored so base disposal still runs.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        Try
            m_Device.RemoveMemory(m_MemorySize)
        Catch ex As Exception

        End Try
        MyBase.DisposeInternal()
    End Sub
End Class
