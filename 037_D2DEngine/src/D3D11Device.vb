' Wraps a SlimDX Direct3D 11 device as a GraphicsEngine device. The constructor picks a hardware
' or WARP driver and creates the device at feature level 10.1. It can lower the rendering quality,
' then builds the context wrapper and two render-target caches that share that quality. Surfaces
' and render targets created through it report their byte sizes with AddMemory and RemoveMemory,
' so MemoryUsage keeps a running estimate of GPU memory. The timer period set in the constructor
' stays in force until DisposeInternal, which tears resources down in roughly the reverse of their
' creation order.
Imports SlimDX
Imports SlimDX.DXGI
Imports GraphicsEngine
Imports SlimDX.Windows
Imports SlimDX.Direct3D11
Imports System.Threading
Imports SlimDX.D3DCompiler
Imports System.Text
Imports System.IO


Public MustInherit Class D3D11Device
    Inherits Win32Device

    ''' <summary>
    ''' Pixel formats D3D11Surface uses when it builds textures: Format is the default 4-byte
    ''' layout, Format64 is for RGB16_Float surfaces and FormatBC3 is for BC3 compressed ones;
    ''' OpenShared also compares against Format64.
    ''' </summary>
    Public Const Format As Integer = DXGI.Format.B8G8R8A8_UNorm
    Public Const Format64 As Integer = DXGI.Format.R16G16B16A16_UNorm
    Public Const FormatBC3 As Integer = DXGI.Format.BC3_UNorm
    Protected m_Device As SlimDX.Direct3D11.Device
    Private m_Context As DeviceContext
    Protected m_DContext As D3D11Context
    Private m_HQRenderTargets As D3D11RenderTargetCache
    Private m_HQMaskTargets As D3D11RenderTargetCache

    ''' <summary>
    ''' Shared by all instances; each constructor increments it atomically and keeps the result in
    ''' m_InstanceCount, so instances are numbered 1, 2, 3 and so on in creation order.
    ''' </summary>
    Private Shared m_DeviceCount As Integer = 0
    ''' <summary>
    ''' Running byte estimate, changed only through Interlocked calls so surfaces and render targets
    ''' can add and remove sizes from different threads.
    ''' </summary>
    Private m_Memory As Long = 0
    Private m_InstanceCount As Integer = 0
    ''' <summary>
    ''' True while timeBeginPeriod(1) still needs its matching timeEndPeriod(1); it is cleared both
    ''' on constructor failure and in DisposeInternal, so the end call happens once.
    ''' </summary>
    Private m_TimerPeriodSet As Boolean = False
    Public Const MaxWidth = 8192
    Public Const MaxHeight = 8192

    ''' <summary>
    ''' Zero and negative sizes are ignored, so a surface whose size stayed 0 changes nothing;
    ''' RemoveMemory uses the same rule, which keeps the pair balanced.
    ''' </summary>
    Friend Sub AddMemory(ByVal m As Long)
        If m > 0 Then
            Interlocked.Add(m_Memory, m)
        End If
    End Sub
    Friend Sub RemoveMemory(ByVal m As Long)
        If m > 0 Then
            Interlocked.Add(m_Memory, -m)
        End If
    End Sub
    Public ReadOnly Property MemoryUsage As Long
        Get
            Return m_Memory
        End Get
    End Property
    Friend ReadOnly Property HQRenderTargets As D3D11RenderTargetCache
        Get
            Return m_HQRenderTargets
        End Get
    End Property

    Friend ReadOnly Property HQMaskTargets As D3D11RenderTargetCache
        Get
            Return m_HQMaskTargets
        End Get
    End Property

    ''' <summary>
    ''' Treats the bytes as UTF-8 HLSL source and compiles the named entry point with the vs_4_0
    ''' profile; compile failures come out as exceptions from ShaderBytecode.Compile. The bytecode
    ''' is stored on the shader's Tag so it can be read back from the shader object later.
    ''' </summary>
    Friend Function CompileVertexShader(ByVal b() As Byte, ByVal entryPoint As String) As VertexShader
        Dim s = ShaderBytecode.Compile(Encoding.UTF8.GetString(b), entryPoint, "vs_4_0", ShaderFlags.None, EffectFlags.None)

        Dim v = New VertexShader(m_Device, s)
        v.Tag = s
        Return v
    End Function
    ''' <summary>
    ''' Same as CompileVertexShader, but compiled with the ps_4_0 profile.
    ''' </summary>
    Friend Function CompilePixelShader(ByVal b() As Byte, ByVal entryPoint As String) As PixelShader
        Dim s = ShaderBytecode.Compile(Encoding.UTF8.GetString(b), entryPoint, "ps_4_0", ShaderFlags.None, EffectFlags.None)
        Dim v = New PixelShader(m_Device, s)
        v.Tag = s
        Return v
    End Function
    Public Sub New(ByVal fps As GraphicsRational, ByVal warp As Boolean)
        MyBase.New(fps)
        m_InstanceCount = Interlocked.Increment(m_DeviceCount)
        Winmm.timeBeginPeriod(1)
        m_TimerPeriodSet = True
        ' WARP selects the software rasterizer and forces LowQuality, so render targets stay
        ' single-sampled, because SampleDescriptionFromQuality multisamples only at
        ' HighestQuality.
        Dim dt = DriverType.Hardware
        If warp Then

            dt = DriverType.Warp
            MyBase.m_Quality = GraphicsQuality.LowQuality
            GraphicsLogging.WriteWarning("CPU Rendering Enabled", "DeviceNew")
        End If

        Try
            ' Only feature level 10.1 is requested, and BgraSupport is needed for the B8G8R8A8
            ' Format. If creation fails, the timer period is released before the GraphicsException
            ' is thrown, because the half-built object never reaches the caller.
            m_Device = New SlimDX.Direct3D11.Device(dt, DeviceCreationFlags.BgraSupport, New SlimDX.Direct3D11.FeatureLevel() {SlimDX.Direct3D11.FeatureLevel.Level_10_1})
        Catch ex As Exception
            Winmm.timeEndPeriod(1)
            m_TimerPeriodSet = False
            Throw New GraphicsException("Graphics Card does not support GT. DirectX 10.1 or higher GPU required.")
        End Try
        ' The adapter description is used only for logging and to fall back to LowQuality when it
        ' contains a particular vendor substring, compared in lower case.
        Using dx = New SlimDX.DXGI.Device(m_Device)
            Using d = dx.Adapter
                Dim s = d.Description.Description
                If Not String.IsNullOrEmpty(s) Then
                    GraphicsLogging.WriteInfo("Graphics Device Selected: " & s, "DeviceNew")
                    If s.ToLower.Contains("intel") Then
                        MyBase.m_Quality = GraphicsQuality.LowQuality
                        GraphicsLogging.WriteWarning("Intel Graphics Mode Enabled", "DeviceNew")
                    End If
                End If
            End Using
        End Using
        ' Order matters here: CreateContext must run before the caches because each cache holds
        ' m_DContext, and m_Quality must be final by now because each cache copies the quality it
        ' is given.
        m_Context = m_Device.ImmediateContext()
        CreateContext()
        m_HQRenderTargets = New D3D11RenderTargetCache(m_DContext, m_Quality)
        m_HQMaskTargets = New D3D11RenderTargetCache(m_DContext, m_Quality)
    End Sub


  
    ''' <summary>
    ''' Overridable so a derived device can supply its own context wrapper; it runs inside this base
    ''' constructor, before any derived constructor body.
    ''' </summary>
    Protected Overridable Sub CreateContext()
        m_DContext = New D3D11Context(Me)
    End Sub
    Public ReadOnly Property Context As DeviceContext
        Get
            Return m_Context
        End Get
    End Property
    Public ReadOnly Property Device As SlimDX.Direct3D11.Device
        Get
            Return m_Device
        End Get
    End Property

    ''' <summary>
    ''' Opens a texture that another device shared by handle, such as the handle an Exportable
    ''' D3D11Surface stores. The surface reports RGB16_Float only for the Format64 layout and
    ''' Undefined otherwise, and its memory is counted at 4 bytes per pixel.
    ''' </summary>
    Public Function OpenShared(handle As IntPtr) As GraphicsSurface
        Dim res = Device.OpenSharedResource(Of Texture2D)(handle)
        Dim txdesc = res.Description
        Dim props As GraphicsSurfaceProperties = Nothing
        props.PixelFormat = GraphicsPixelFormat.Undefined
        props.Size = New GraphicsSize(txdesc.Width, txdesc.Height)
        If txdesc.Format = Format64 Then
            props.PixelFormat = GraphicsPixelFormat.RGB16_Float
        End If
        Return New D3D11Surface(Me, props, res)
    End Function

    ''' <summary>
    ''' Surfaces created through this public path use proxy True, so a RenderTarget surface made
    ''' here is single-sampled and any multisampling happens in a separate cached target.
    ''' </summary>
    Public Overrides Function CreateSurface(ByVal props As GraphicsSurfaceProperties) As GraphicsSurface
        Return CreateSurfaceInternal(props, True)
    End Function
    Public Overridable Function CreateSurfaceInternal(ByVal props As GraphicsSurfaceProperties, ByVal proxy As Boolean) As GraphicsSurface
        Return New D3D11Surface(Me, props, proxy, New GraphicsData)
    End Function
    ''' <summary>
    ''' The caches go first because the render targets they hold depend on m_DContext and the
    ''' device. The context wrapper, the immediate context and the device follow, each set to
    ''' Nothing so a repeated call skips it.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()

        If m_HQRenderTargets IsNot Nothing Then
            m_HQRenderTargets.Dispose()
        End If
        If m_HQMaskTargets IsNot Nothing Then
            m_HQMaskTargets.Dispose()
        End If
        If m_DContext IsNot Nothing Then
            m_DContext.Dispose()
            m_DContext = Nothing
        End If
        If m_Context IsNot Nothing Then
            m_Context.Dispose()
            m_Context = Nothing
        End If
        If m_Device IsNot Nothing Then
            m_Device.Dispose()
            m_Device = Nothing
        End If
        If m_TimerPeriodSet Then
            Winmm.timeEndPeriod(1)
            m_TimerPeriodSet = False
        End If

        MyBase.DisposeInternal()
    End Sub

    Public Overrides Function CreateTransform(props As GraphicsTransformProperties) As GraphicsTransformResource
        Return New D3D11Transform(props)
    End Function
    ''' <summary>
    ''' For HighestQuality, probes sample counts 8, 7 and so on down to 1, and returns the first
    ''' count whose quality-level count is above zero, always with quality 0. For example, if counts
    ''' 8 to 5 report none and 4 reports some, the result is 4 samples. Any other quality, or no
    ''' supported count, gives 1 sample.
    ''' </summary>
    Public Function SampleDescriptionFromQuality(ByVal fmt As DXGI.Format, ByVal q As GraphicsQuality) As DXGI.SampleDescription
        Dim sd As SampleDescription
        Select Case q
            Case GraphicsQuality.HighestQuality
                Dim i = 8
                Do
                    Dim b = m_Device.CheckMultisampleQualityLevels(fmt, i)
                    If b > 0 Then
                        GraphicsLogging.WriteInfo(fmt.ToString & " " & i & " " & b, "SampleQuality")
                        sd = New DXGI.SampleDescription(i, 0)
                        Return sd
                    End If
                    i -= 1
                Loop While i >= 1
            Case Else
        End Select
        sd = New DXGI.SampleDescription(1, 0)
        Return sd
    End Function

    Public Overrides Function GetContext() As GraphicsContext
        Return m_DContext
    End Function

    Public Overrides Function CreateBitmap(ByVal filename As String) As GraphicsBitmapResource
        Return Nothing
    End Function

    Public Overrides Function CreateVertexBuffer(ByVal v As GraphicsVertexDescription) As GraphicsVertexBufferResource
        Return New D3D11VertexBuffer(Me, v)
    End Function

    Public Overrides Function CreateText(props As GraphicsTextProperties) As GraphicsText
        Return Nothing
    End Function

    Public Overrides Function CreateBrush(ByVal props As GraphicsBrushProperties) As GraphicsBrushResource
        Return Nothing
    End Function

    Public Overrides Function CreateSwapChain(w As GraphicsWindow) As GraphicsSwapChain
        Return New D3D11SwapChain(Me, w)
    End Function

    Public Overrides Function CreateStrokeStyle(props As GraphicsStrokeStyleProperties) As GraphicsStrokeStyleResource
        Return Nothing
    End Function

    Public Overrides Function CreateEffect(props As GraphicsEffectProperties) As GraphicsEffectResource
        Return Nothing
    End Function

    Public Overrides Function CreateBitmap(ByVal s As GraphicsSurface) As GraphicsBitmapResource
        Return Nothing
    End Function

    Public Overrides Function GetFontFamilyNames() As String()
        Return New String() {}
    End Function

    Public Overrides Function CreateEffectsSurface(s As GraphicsSurface) As GraphicsEffectSurface
        Return Nothing
    End Function

    Public Overrides Function CreateBitmap(filename As String, m As Stream) As GraphicsBitmapResource
        Return Nothing
    End Function

    Public Overrides Function CreateTextVertex(ByVal props As GraphicsTextPropertiesBase, text As String) As GraphicsVertexDescription
        Return Nothing
    End Function

End Class
