' Stand-in for SlimDX.Direct3D11 (no registry serves SlimDX): creating a Device fails as on a machine without a Direct3D 11 GPU, so nothing built on a device exists here.
Imports SlimDX.D3DCompiler
Imports SlimDX.DXGI

Namespace SlimDX.Direct3D11

    Public Enum DriverType
        Hardware = 1
        Warp = 5
    End Enum

    <Flags()> Public Enum DeviceCreationFlags
        None = 0
        BgraSupport = &H20
    End Enum

    Public Enum FeatureLevel
        Level_10_1 = &HA100
    End Enum

    Public Enum ResourceUsage
        [Default] = 0
        Immutable = 1
        Dynamic = 2
        Staging = 3
    End Enum

    <Flags()> Public Enum BindFlags
        None = 0
        VertexBuffer = 1
        IndexBuffer = 2
        ConstantBuffer = 4
        ShaderResource = 8
        RenderTarget = &H20
        DepthStencil = &H40
    End Enum

    <Flags()> Public Enum CpuAccessFlags
        None = 0
        Write = &H10000
        Read = &H20000
    End Enum

    <Flags()> Public Enum ResourceOptionFlags
        None = 0
        [Shared] = 2
    End Enum

    Public Enum MapMode
        Read = 1
        Write = 2
        ReadWrite = 3
        WriteDiscard = 4
        WriteNoOverwrite = 5
    End Enum

    <Flags()> Public Enum MapFlags
        None = 0
        DoNotWait = &H100000
    End Enum

    Public Enum Filter
        MinMagMipLinear = &H15
    End Enum

    Public Enum TextureAddressMode
        Wrap = 1
        Mirror = 2
        Clamp = 3
    End Enum

    Public Enum Comparison
        Never = 1
        Less = 2
        Equal = 3
        LessEqual = 4
        Greater = 5
        NotEqual = 6
        GreaterEqual = 7
        Always = 8
    End Enum

    Public Enum BlendOption
        Zero = 1
        One = 2
        SourceAlpha = 5
        InverseSourceAlpha = 6
    End Enum

    Public Enum BlendOperation
        Add = 1
    End Enum

    <Flags()> Public Enum ColorWriteMaskFlags
        All = 15
    End Enum

    Public Enum CullMode
        None = 1
        Front = 2
        Back = 3
    End Enum

    Public Enum FillMode
        Wireframe = 2
        Solid = 3
    End Enum

    Public Enum DepthWriteMask
        Zero = 0
        All = 1
    End Enum

    Public Enum StencilOperation
        Keep = 1
    End Enum

    <Flags()> Public Enum DepthStencilClearFlags
        Depth = 1
        Stencil = 2
    End Enum

    Public Enum PrimitiveTopology
        TriangleList = 4
        TriangleStrip = 5
    End Enum

    Public Enum DepthStencilViewDimension
        Texture2D = 3
        Texture2DMultisampled = 5
    End Enum

    Public Enum InputClassification
        PerVertexData = 0
    End Enum

    <Flags()> Public Enum QueryFlags
        None = 0
    End Enum

    Public Enum QueryType
        [Event] = 0
    End Enum

    Public Structure Texture2DDescription
        Public Width As Integer
        Public Height As Integer
        Public MipLevels As Integer
        Public ArraySize As Integer
        Public Format As Format
        Public SampleDescription As SampleDescription
        Public Usage As ResourceUsage
        Public BindFlags As BindFlags
        Public CpuAccessFlags As CpuAccessFlags
        Public OptionFlags As ResourceOptionFlags
    End Structure

    Public Structure BufferDescription
        Public SizeInBytes As Integer
        Public Usage As ResourceUsage
        Public BindFlags As BindFlags
        Public CpuAccessFlags As CpuAccessFlags
        Public OptionFlags As ResourceOptionFlags
        Public StructureByteStride As Integer
    End Structure

    Public Structure RenderTargetBlendDescription
        Public BlendEnable As Boolean
        Public SourceBlend As BlendOption
        Public DestinationBlend As BlendOption
        Public BlendOperation As BlendOperation
        Public SourceBlendAlpha As BlendOption
        Public DestinationBlendAlpha As BlendOption
        Public BlendOperationAlpha As BlendOperation
        Public RenderTargetWriteMask As ColorWriteMaskFlags
    End Structure

    Public Structure BlendStateDescription
        Public AlphaToCoverageEnable As Boolean
        Public IndependentBlendEnable As Boolean
        Private m_RenderTargets As RenderTargetBlendDescription()
        ''' <summary>
        ''' Eight entries, made on first use.
        ''' </summary>
        Public ReadOnly Property RenderTargets As RenderTargetBlendDescription()
            Get
                If m_RenderTargets Is Nothing Then m_RenderTargets = New RenderTargetBlendDescription(7) {}
                Return m_RenderTargets
            End Get
        End Property
    End Structure

    Public Structure DepthStencilOperationDescription
        Public FailOperation As StencilOperation
        Public DepthFailOperation As StencilOperation
        Public PassOperation As StencilOperation
        Public Comparison As Comparison
    End Structure

    Public Structure DepthStencilStateDescription
        Public IsDepthEnabled As Boolean
        Public DepthWriteMask As DepthWriteMask
        Public DepthComparison As Comparison
        Public IsStencilEnabled As Boolean
        Public StencilReadMask As Byte
        Public StencilWriteMask As Byte
        Public FrontFace As DepthStencilOperationDescription
        Public BackFace As DepthStencilOperationDescription
    End Structure

    Public Structure RasterizerStateDescription
        Public FillMode As FillMode
        Public CullMode As CullMode
        Public IsFrontCounterclockwise As Boolean
        Public IsDepthClipEnabled As Boolean
        Public IsScissorEnabled As Boolean
        Public IsMultisampleEnabled As Boolean
    End Structure

    Public Structure SamplerDescription
        Public Filter As Filter
        Public AddressU As TextureAddressMode
        Public AddressV As TextureAddressMode
        Public AddressW As TextureAddressMode
        Public MaximumAnisotropy As Integer
        Public ComparisonFunction As Comparison
        Public MaximumLod As Single
    End Structure

    Public Structure DepthStencilViewDescription
        Public Format As Format
        Public Dimension As DepthStencilViewDimension
        Public MipSlice As Integer
    End Structure

    Public Structure InputElement
        Public Const AppendAligned As Integer = -1
        Public SemanticName As String
        Public SemanticIndex As Integer
        Public Format As Format
        Public Slot As Integer
        Public AlignedByteOffset As Integer
        Public Classification As InputClassification
        Public InstanceDataStepRate As Integer
    End Structure

    Public Structure QueryDescription
        Public Type As QueryType
        Public Flags As QueryFlags
    End Structure

    Public Structure Viewport
        Public X As Single
        Public Y As Single
        Public Width As Single
        Public Height As Single
        Public MinZ As Single
        Public MaxZ As Single
        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
        End Sub
    End Structure

    Public Structure ResourceRegion
        Public Left, Top, Front, Right, Bottom, Back As Integer
        Public Sub New(ByVal left As Integer, ByVal top As Integer, ByVal front As Integer, ByVal right As Integer, ByVal bottom As Integer, ByVal back As Integer)
            Me.Left = left
            Me.Top = top
            Me.Front = front
            Me.Right = right
            Me.Bottom = bottom
            Me.Back = back
        End Sub
    End Structure

    Public Structure VertexBufferBinding
        Public Buffer As Buffer
        Public Stride As Integer
        Public Offset As Integer
        Public Sub New(ByVal buffer As Buffer, ByVal stride As Integer, ByVal offset As Integer)
            Me.Buffer = buffer
            Me.Stride = stride
            Me.Offset = offset
        End Sub
    End Structure

    Public Class Device
        Inherits ComObject
        ''' <summary>
        ''' Throws for every driver type and flag set, Warp included, whereas SlimDX creates a
        ''' software device for Warp on a machine without GPU support. A fallback from Hardware to
        ''' Warp therefore fails the same way here.
        ''' </summary>
        Public Sub New(ByVal driverType As DriverType, ByVal flags As DeviceCreationFlags, ByVal ParamArray featureLevels As FeatureLevel())
            Throw NoDevice()
        End Sub
        Public ReadOnly Property ImmediateContext As DeviceContext
            Get
                Throw NoDevice()
            End Get
        End Property
        Public ReadOnly Property Factory As Factory
            Get
                Throw NoDevice()
            End Get
        End Property
        Public Function CheckMultisampleQualityLevels(ByVal format As Format, ByVal sampleCount As Integer) As Integer
            Throw NoDevice()
        End Function
        Public Function OpenSharedResource(Of T As ComObject)(ByVal handle As IntPtr) As T
            Throw NoDevice()
        End Function
    End Class

    Public MustInherit Class DeviceChild
        Inherits ComObject
        ''' <summary>
        ''' Every resource, view, layout, shader, query and context constructor runs this base
        ''' constructor first. So the empty constructor bodies further down still throw, unlike
        ''' SlimDX, where they create the native object on the given device.
        ''' </summary>
        Protected Sub New()
            Throw NoDevice()
        End Sub
    End Class

    Public Class Resource
        Inherits DeviceChild
        Public Shared Function FromSwapChain(Of T As Resource)(ByVal swapChain As SwapChain, ByVal index As Integer) As T
            Throw NoDevice()
        End Function
    End Class

    Public Class Texture2D
        Inherits Resource
        Public Sub New(ByVal device As Device, ByVal description As Texture2DDescription)
        End Sub
        Public Sub New(ByVal device As Device, ByVal description As Texture2DDescription, ByVal data As DataRectangle)
        End Sub
        Public ReadOnly Property Description As Texture2DDescription
            Get
                Throw NoDevice()
            End Get
        End Property
        Public Function AsSurface() As DXGI.Surface
            Throw NoDevice()
        End Function
    End Class

    Public Class Buffer
        Inherits Resource
        Public Sub New(ByVal device As Device, ByVal description As BufferDescription)
        End Sub
        Public Sub New(ByVal device As Device, ByVal data As DataStream, ByVal description As BufferDescription)
        End Sub
    End Class

    Public Class BlendState
        Inherits DeviceChild
        Public Shared Function FromDescription(ByVal device As Device, ByVal description As BlendStateDescription) As BlendState
            Throw NoDevice()
        End Function
    End Class

    Public Class DepthStencilState
        Inherits DeviceChild
        Public Shared Function FromDescription(ByVal device As Device, ByVal description As DepthStencilStateDescription) As DepthStencilState
            Throw NoDevice()
        End Function
    End Class

    Public Class RasterizerState
        Inherits DeviceChild
        Public Shared Function FromDescription(ByVal device As Device, ByVal description As RasterizerStateDescription) As RasterizerState
            Throw NoDevice()
        End Function
    End Class

    Public Class SamplerState
        Inherits DeviceChild
        Public Shared Function FromDescription(ByVal device As Device, ByVal description As SamplerDescription) As SamplerState
            Throw NoDevice()
        End Function
    End Class

    Public Class RenderTargetView
        Inherits DeviceChild
        Public Sub New(ByVal device As Device, ByVal resource As Resource)
        End Sub
    End Class

    Public Class ShaderResourceView
        Inherits DeviceChild
        Public Sub New(ByVal device As Device, ByVal resource As Resource)
        End Sub
    End Class

    Public Class DepthStencilView
        Inherits DeviceChild
        Public Sub New(ByVal device As Device, ByVal resource As Resource, ByVal description As DepthStencilViewDescription)
        End Sub
    End Class

    Public Class InputLayout
        Inherits DeviceChild
        Public Sub New(ByVal device As Device, ByVal shaderBytecode As ShaderBytecode, ByVal elements As InputElement())
        End Sub
    End Class

    Public Class VertexShader
        Inherits DeviceChild
        Public Sub New(ByVal device As Device, ByVal shaderBytecode As ShaderBytecode)
        End Sub
    End Class

    Public Class PixelShader
        Inherits DeviceChild
        Public Sub New(ByVal device As Device, ByVal shaderBytecode As ShaderBytecode)
        End Sub
    End Class

    Public Class Query
        Inherits DeviceChild
        Public Sub New(ByVal device As Device, ByVal description As QueryDescription)
        End Sub
    End Class

    Public Class PixelShaderWrapper
        ''' <summary>
        ''' These stage wrappers inherit nothing that throws, so they can be created with New here.
        ''' Their setters ignore every argument, whereas SlimDX binds the shader, sampler, view or
        ''' buffer to a stage of its context.
        ''' </summary>
        Public Sub [Set](ByVal shader As PixelShader)
        End Sub
        Public Sub SetSampler(ByVal sampler As SamplerState, ByVal slot As Integer)
        End Sub
        Public Sub SetShaderResource(ByVal resourceView As ShaderResourceView, ByVal slot As Integer)
        End Sub
        Public Sub SetConstantBuffer(ByVal constantBuffer As Buffer, ByVal slot As Integer)
        End Sub
    End Class

    Public Class VertexShaderWrapper
        Public Sub [Set](ByVal shader As VertexShader)
        End Sub
        Public Sub SetConstantBuffer(ByVal constantBuffer As Buffer, ByVal slot As Integer)
        End Sub
    End Class

    Public Class OutputMergerWrapper
        Public Property BlendState As BlendState
        Public Property DepthStencilState As DepthStencilState
        Public Sub SetTargets(ByVal depthStencilView As DepthStencilView, ByVal renderTargetView As RenderTargetView)
        End Sub
    End Class

    Public Class InputAssemblerWrapper
        Public Property InputLayout As InputLayout
        Public Property PrimitiveTopology As PrimitiveTopology
        Public Sub SetVertexBuffers(ByVal slot As Integer, ByVal vertexBufferBinding As VertexBufferBinding)
        End Sub
        Public Sub SetIndexBuffer(ByVal indexBuffer As Buffer, ByVal format As Format, ByVal offset As Integer)
        End Sub
    End Class

    Public Class RasterizerWrapper
        Public Property State As RasterizerState
        Public Sub SetViewports(ByVal viewport As Viewport)
        End Sub
    End Class

    ''' <summary>
    ''' Only a Device hands one out, so no instance exists here.
    ''' </summary>
    Public Class DeviceContext
        Inherits DeviceChild
        ''' <summary>
        ''' These read-only properties are never assigned, so each returns Nothing. SlimDX returns
        ''' the context's device and stage wrappers.
        ''' </summary>
        Public ReadOnly Property Device As Device
        Public ReadOnly Property PixelShader As PixelShaderWrapper
        Public ReadOnly Property VertexShader As VertexShaderWrapper
        Public ReadOnly Property OutputMerger As OutputMergerWrapper
        Public ReadOnly Property InputAssembler As InputAssemblerWrapper
        Public ReadOnly Property Rasterizer As RasterizerWrapper
        ''' <summary>
        ''' The clear, unmap, draw, flush, copy and resolve calls here return at once and ignore
        ''' their arguments, whereas SlimDX issues them to the context. Only the map calls throw.
        ''' </summary>
        Public Sub ClearRenderTargetView(ByVal view As RenderTargetView, ByVal color As Color4)
        End Sub
        Public Sub ClearDepthStencilView(ByVal view As DepthStencilView, ByVal flags As DepthStencilClearFlags, ByVal depth As Single, ByVal stencil As Byte)
        End Sub
        Public Function MapSubresource(ByVal resource As Buffer, ByVal mode As MapMode, ByVal flags As MapFlags) As DataBox
            Throw NoDevice()
        End Function
        Public Function MapSubresource(ByVal resource As Texture2D, ByVal mipSlice As Integer, ByVal arraySlice As Integer, ByVal mode As MapMode, ByVal flags As MapFlags) As DataBox
            Throw NoDevice()
        End Function
        Public Sub UnmapSubresource(ByVal resource As Resource, ByVal subresource As Integer)
        End Sub
        Public Sub DrawIndexed(ByVal indexCount As Integer, ByVal startIndexLocation As Integer, ByVal baseVertexLocation As Integer)
        End Sub
        Public Sub Flush()
        End Sub
        Public Sub CopyResource(ByVal source As Resource, ByVal destination As Resource)
        End Sub
        Public Sub CopySubresourceRegion(ByVal source As Resource, ByVal sourceSubresource As Integer, ByVal region As ResourceRegion, ByVal destination As Resource, ByVal destinationSubresource As Integer, ByVal x As Integer, ByVal y As Integer, ByVal z As Integer)
        End Sub
        Public Sub ResolveSubresource(ByVal source As Resource, ByVal sourceSubresource As Integer, ByVal destination As Resource, ByVal destinationSubresource As Integer, ByVal format As Format)
        End Sub
    End Class

End Namespace
