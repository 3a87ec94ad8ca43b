' Draws textured, transformed models into Direct3D 11 render targets through SlimDX, as the
' Direct3D 11 implementation of GraphicsContext. The constructor builds fixed pipeline objects
' (shaders, samplers, blend, rasterizer and depth states, input layout, constant buffers) and
' registers each with AddDisp. BeginCompose resolves the proxy target it is given to the actual
' target, clears it, binds it and sets m_TargetViewport and m_RenderTarget. DrawModel reads that
' viewport and target, so it must run after BeginCompose. BeginDrawMask and EndDrawMask redirect
' output into the proxy's mask target and then restore the composition target, leaving
' m_LastMaskSurface for DrawModel's Crop mask mode; EndCompose completes the proxy.
Imports SlimDX
Imports SlimDX.D3DCompiler
Imports SlimDX.DXGI
Imports SlimDX.Direct3D11
Imports GraphicsEngine
Imports System.Runtime.InteropServices

Public Class D3D11Context
    Inherits GraphicsContext

    ''' <summary>
    ''' Context taken from the device. Every state, buffer and draw call in this class goes through
    ''' it.
    ''' </summary>
    Private m_Context As DeviceContext

    ''' <summary>
    ''' World, view and projection, stored transposed, as the base for each draw. DrawModel works on
    ''' a copy and writes back only a rebuilt view and projection.
    ''' </summary>
    Private m_Matrix As MatrixBufferType
    ''' <summary>
    ''' Aspect ratio that m_Matrix's projection was built for. It is still 0 when the constructor
    ''' runs SetupMatrices, so the first DrawModel with a nonzero ratio rebuilds the projection.
    ''' </summary>
    Private m_MatrixAspectRatio As Single
    Private m_MatrixBuffer As Buffer
    Private m_PixelBuffer As Buffer

    ''' <summary>
    ''' Set by BeginCompose and cleared by EndCompose.
    ''' </summary>
    Protected m_Composing As Boolean = False

    ''' <summary>
    ''' Set only in BeginCompose. DrawModel divides by its width and height, so they are zero until
    ''' a composition has begun.
    ''' </summary>
    Private m_TargetViewport As Viewport
    Private m_CullBack As RasterizerState
    Private m_CullNone As RasterizerState
    Private m_PS As PixelShader
    Private m_VS As VertexShader
    ''' <summary>
    ''' Actual target resolved from the proxy. DrawModel and EndDrawMask draw into this one.
    ''' </summary>
    Private m_RenderTarget As D3D11RenderTarget
    ''' <summary>
    ''' Target passed to BeginCompose. It supplies the actual target, the mask target and the
    ''' completion calls.
    ''' </summary>
    Private m_ProxyRenderTarget As D3D11RenderTarget
    Private m_BlendStatePremultiplied As BlendState
    Private m_BlendStateReplace As BlendState
    Private m_BlendStateStraight As BlendState
    Private m_BlendStateAdditive As BlendState
    Private m_DepthStencilDefault As DepthStencilState
    ''' <summary>
    ''' Mask produced by the last EndDrawMask. DrawModel binds it to pixel shader slot 1 in Crop
    ''' mask mode.
    ''' </summary>
    Private m_LastMaskSurface As D3D11Surface

    ''' <summary>
    ''' Written raw into m_MatrixBuffer by UploadMatrix. Field order is the order the vertex shader
    ''' receives them: three 64-byte matrices, 192 bytes in all.
    ''' </summary>
    Private Structure MatrixBufferType
        Public World As Matrix
        Public View As Matrix
        Public Projection As Matrix
    End Structure

    ''' <summary>
    ''' Crop range used when a draw supplies no crop: 0 to 1 on both axes.
    ''' </summary>
    Private m_DefaultCrop As New Vector4(0, 0, 1, 1)

    Private m_WrapSampler As SamplerState
    Private m_ClampSampler As SamplerState
    Private m_MirrorSampler As SamplerState

    Private m_Event As Query

    ''' <summary>
    ''' Order matters here. SetupMatrices creates m_MatrixBuffer before UploadMatrix maps it.
    ''' SetupShaders must precede SetInputLayout, which reads the vertex shader bytecode from
    ''' m_VS.Tag.
    ''' </summary>
    Sub New(ByVal d As D3D11Device)
        MyBase.New(d)

        m_Context = d.Context

        SetupMatrices()
        UploadMatrix(m_Matrix)
        SetupPixelBuffer()

        SetupDepthStencilState()
        SetupRasterizerState()
        SetupShaders()
        SetInputLayout()
        SetupBlendState()

        ' An event-type query on the device, registered for disposal with the other resources.
        Dim qdesc As New QueryDescription
        qdesc.Flags = QueryFlags.None
        qdesc.Type = QueryType.Event
        m_Event = New Query(d.Device, qdesc)

        AddDisp(m_Event)
    End Sub

    ''' <summary>
    ''' Compiles the texture shaders from resources and binds them. Each shader's Tag is disposed as
    ''' well; SetInputLayout casts the vertex shader's Tag to ShaderBytecode.
    ''' </summary>
    Private Sub SetupShaders()
        Dim d As D3D11Device = DirectCast(m_Device, D3D11Device)
        m_VS = d.CompileVertexShader(My.Resources.texturevs, "TextureVertexShader")
        m_PS = d.CompilePixelShader(My.Resources.textureps, "TexturePixelShader")

        Me.m_Context.PixelShader.Set(m_PS)
        Me.m_Context.VertexShader.Set(m_VS)

        AddDisp(m_PS)
        AddDisp(m_VS)
        AddDisp(DirectCast(m_PS.Tag, IDisposable))
        AddDisp(DirectCast(m_VS.Tag, IDisposable))

        ' One description is reused for all three samplers. Between them only the address modes
        ' change: wrap, then clamp, then mirror, all with trilinear filtering.
        Dim sDesc As New SamplerDescription
        sDesc.Filter = Filter.MinMagMipLinear
        sDesc.AddressU = TextureAddressMode.Wrap
        sDesc.AddressV = TextureAddressMode.Wrap
        sDesc.AddressW = TextureAddressMode.Wrap
        sDesc.MaximumAnisotropy = 1
        sDesc.ComparisonFunction = Comparison.Always
        sDesc.MaximumLod = Single.MaxValue

        m_WrapSampler = SamplerState.FromDescription(d.Device, sDesc)
        AddDisp(m_WrapSampler)

        sDesc.AddressU = TextureAddressMode.Clamp
        sDesc.AddressV = TextureAddressMode.Clamp
        sDesc.AddressW = TextureAddressMode.Clamp

        m_ClampSampler = SamplerState.FromDescription(d.Device, sDesc)
        AddDisp(m_ClampSampler)

        sDesc.AddressU = TextureAddressMode.Mirror
        sDesc.AddressV = TextureAddressMode.Mirror
        sDesc.AddressW = TextureAddressMode.Mirror

        m_MirrorSampler = SamplerState.FromDescription(d.Device, sDesc)
        AddDisp(m_MirrorSampler)

        ' Slots 0 and 1 both start with clamping. DrawModel later swaps slot 0 according to the
        ' draw's wrap mode; slot 1, used for the mask, keeps clamp.
        Me.m_Context.PixelShader.SetSampler(m_ClampSampler, 0)

        Me.m_Context.PixelShader.SetSampler(m_ClampSampler, 1)

    End Sub

    ''' <summary>
    ''' Builds four blend states from one description that is changed step by step, then binds the
    ''' premultiplied one as the default.
    ''' </summary>
    Private Sub SetupBlendState()
        Dim d As D3D11Device = DirectCast(m_Device, D3D11Device)
        Dim bd As BlendStateDescription
        ' premultiplied

        bd = New BlendStateDescription
        ' Premultiplied "over": result = src + dst·(1 − srcA). For example, src (0.5,0,0,0.5) over
        ' dst (0,0,1,1) gives (0.5,0,0.5,1).
        bd.IndependentBlendEnable = False
        bd.RenderTargets(0).BlendEnable = True
        bd.RenderTargets(0).SourceBlend = BlendOption.One
        bd.RenderTargets(0).DestinationBlend = BlendOption.InverseSourceAlpha
        bd.RenderTargets(0).BlendOperation = BlendOperation.Add
        bd.RenderTargets(0).BlendOperationAlpha = BlendOperation.Add
        bd.RenderTargets(0).SourceBlendAlpha = BlendOption.One
        bd.RenderTargets(0).DestinationBlendAlpha = BlendOption.InverseSourceAlpha
        bd.RenderTargets(0).RenderTargetWriteMask = ColorWriteMaskFlags.All
        m_BlendStatePremultiplied = BlendState.FromDescription(d.Device, bd)
        AddDisp(m_BlendStatePremultiplied)


        ' Straight colour is weighted by source alpha, and alpha composites "over" the destination.
        bd.RenderTargets(0).BlendEnable = True
        bd.RenderTargets(0).SourceBlend = BlendOption.SourceAlpha
        bd.RenderTargets(0).DestinationBlend = BlendOption.InverseSourceAlpha
        bd.RenderTargets(0).BlendOperation = BlendOperation.Add
        bd.RenderTargets(0).BlendOperationAlpha = BlendOperation.Add
        bd.RenderTargets(0).SourceBlendAlpha = BlendOption.One
        bd.RenderTargets(0).DestinationBlendAlpha = BlendOption.InverseSourceAlpha
        bd.RenderTargets(0).RenderTargetWriteMask = ColorWriteMaskFlags.All
        m_BlendStateStraight = BlendState.FromDescription(d.Device, bd)
        AddDisp(m_BlendStateStraight)


        ' bd still holds the settings from the state above; only blending is switched off
        ' here.
        bd.RenderTargets(0).BlendEnable = False
        m_BlendStateReplace = BlendState.FromDescription(d.Device, bd)
        AddDisp(m_BlendStateReplace)

        ' Additive: colour is src + dst. Alpha still composites as src + dst·(1 − srcA).
        bd.RenderTargets(0).BlendEnable = True
        bd.RenderTargets(0).SourceBlend = BlendOption.One
        bd.RenderTargets(0).DestinationBlend = BlendOption.One
        bd.RenderTargets(0).BlendOperation = BlendOperation.Add
        bd.RenderTargets(0).BlendOperationAlpha = BlendOperation.Add
        bd.RenderTargets(0).SourceBlendAlpha = BlendOption.One
        bd.RenderTargets(0).DestinationBlendAlpha = BlendOption.InverseSourceAlpha
        bd.RenderTargets(0).RenderTargetWriteMask = ColorWriteMaskFlags.All
        m_BlendStateAdditive = BlendState.FromDescription(d.Device, bd)
        AddDisp(m_BlendStateAdditive)

        m_Context.OutputMerger.BlendState = m_BlendStatePremultiplied

    End Sub

    ''' <summary>
    ''' Vertex layout: position at byte 0 (default offset), texcoord at 12, normal at 20, so a
    ''' 32-byte stride. Vertex buffers drawn here must match this layout and the shader's input
    ''' signature.
    ''' </summary>
    Private Sub SetInputLayout()
        Dim d As D3D11Device = DirectCast(m_Device, D3D11Device)
        Dim elems(2) As InputElement

        elems(0).SemanticName = "POSITION"
        elems(0).SemanticIndex = 0
        elems(0).Format = Format.R32G32B32_Float
        elems(0).Classification = InputClassification.PerVertexData

        elems(1).SemanticName = "TEXCOORD"
        elems(1).SemanticIndex = 0
        elems(1).Format = Format.R32G32_Float
        elems(1).Classification = InputClassification.PerVertexData
        elems(1).AlignedByteOffset = InputElement.AppendAligned

        elems(2).SemanticName = "NORMAL"
        elems(2).SemanticIndex = 0
        elems(2).Format = Format.R32G32B32_Float
        elems(2).Classification = InputClassification.PerVertexData
        elems(2).AlignedByteOffset = InputElement.AppendAligned

        Dim bytecode As ShaderBytecode = DirectCast(m_VS.Tag, ShaderBytecode)
        Dim layout As New SlimDX.Direct3D11.InputLayout(d.Device, bytecode, elems)
        AddDisp(layout)

        m_Context.InputAssembler.InputLayout = layout
        ' Only an initial value. DrawModel sets the topology from each vertex buffer.
        m_Context.InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleStrip

    End Sub

    ''' <summary>
    ''' Creates culling and non-culling variants with clockwise front faces. DrawModel picks one per
    ''' vertex buffer.
    ''' </summary>
    Private Sub SetupRasterizerState()
        Dim d As D3D11Device = DirectCast(m_Device, D3D11Device)

        Dim rd As New RasterizerStateDescription

        rd.CullMode = CullMode.Back
        rd.FillMode = FillMode.Solid
        rd.IsDepthClipEnabled = True
        rd.IsScissorEnabled = False
        rd.IsMultisampleEnabled = True
        rd.IsFrontCounterclockwise = False

        m_CullBack = SlimDX.Direct3D11.RasterizerState.FromDescription(d.Device, rd)
        rd.CullMode = CullMode.None
        m_CullNone = SlimDX.Direct3D11.RasterizerState.FromDescription(d.Device, rd)

        ' No culling until a draw asks for it.
        Me.m_Context.Rasterizer.State = m_CullNone

        AddDisp(m_CullBack)
        AddDisp(m_CullNone)

    End Sub

    ''' <summary>
    ''' Depth testing with LessEqual and depth writes on; stencil is disabled, so the face
    ''' operations have no effect. DrawModel clears depth before each model, so a model is
    ''' depth-tested only against its own triangles.
    ''' </summary>
    Private Sub SetupDepthStencilState()
        Dim d As D3D11Device = DirectCast(m_Device, D3D11Device)

        Dim dsd As New DepthStencilStateDescription

        dsd.IsDepthEnabled = True
        dsd.DepthWriteMask = DepthWriteMask.All
        dsd.DepthComparison = Comparison.LessEqual
        dsd.IsStencilEnabled = False
        dsd.StencilReadMask = Byte.MaxValue
        dsd.StencilWriteMask = Byte.MaxValue
        dsd.FrontFace = New DepthStencilOperationDescription With {
            .FailOperation = StencilOperation.Keep,
            .DepthFailOperation = StencilOperation.Keep,
            .PassOperation = StencilOperation.Keep,
            .Comparison = Comparison.Always}

        dsd.BackFace = New DepthStencilOperationDescription With {
            .FailOperation = StencilOperation.Keep,
            .DepthFailOperation = StencilOperation.Keep,
            .PassOperation = StencilOperation.Keep,
            .Comparison = Comparison.Never}

        Dim state As DepthStencilState = SlimDX.Direct3D11.DepthStencilState.FromDescription(d.Device, dsd)
        AddDisp(state)

        Me.m_Context.OutputMerger.DepthStencilState = state

        m_DepthStencilDefault = state
    End Sub

    ''' <summary>
    ''' Pixel shader constants: four Vector4 values, 64 bytes, filled by UpdatePixelBuffer.
    ''' </summary>
    Private Sub SetupPixelBuffer()
        Dim bDesc As BufferDescription
        bDesc.Usage = ResourceUsage.Dynamic
        bDesc.SizeInBytes = Marshal.SizeOf(GetType(Vector4)) * 4
        bDesc.BindFlags = BindFlags.ConstantBuffer
        bDesc.CpuAccessFlags = CpuAccessFlags.Write

        m_PixelBuffer = New Buffer(m_Context.Device, bDesc)
        AddDisp(m_PixelBuffer)

    End Sub

    ''' <summary>
    ''' WriteDiscard hands back fresh memory, so all four vectors are written on every call. Their
    ''' order (settings, crop, feather, settings2) is the layout the pixel shader reads from slot 0.
    ''' </summary>
    Private Sub UpdatePixelBuffer(ByVal settings As Vector4, ByVal crop As Vector4, ByVal cropfeather As Vector4, ByVal settings2 As Vector4)

        Dim db As DataBox = m_Context.MapSubresource(m_PixelBuffer, MapMode.WriteDiscard, SlimDX.Direct3D11.MapFlags.None)

        db.Data.Write(settings)
        db.Data.Write(crop)
        db.Data.Write(cropfeather)
        db.Data.Write(settings2)

        m_Context.UnmapSubresource(m_PixelBuffer, 0)

        m_Context.PixelShader.SetConstantBuffer(m_PixelBuffer, 0)

    End Sub

    ''' <summary>
    ''' Builds the base projection and view for the current cached aspect ratio and creates the
    ''' matrix constant buffer. The view distance is derived from the field of view.
    ''' </summary>
    Private Sub SetupMatrices()

        Dim fov As Single = D3D11Helper.CreateProjectionDegrees(m_MatrixAspectRatio)
        Dim depth As Single = D3D11Helper.CreateProjectionDistance(fov)


        m_Matrix.Projection = D3D11Helper.CreateProjectionMatrix(m_MatrixAspectRatio, fov)
        m_Matrix.View = D3D11Helper.CreateViewMatrix(depth)
        m_Matrix.World = Matrix.Identity


        ' Matrices are transposed before upload to suit HLSL's default column-major constant
        ' packing. DrawModel keeps this convention.
        m_Matrix.Projection = Matrix.Transpose(m_Matrix.Projection)
        m_Matrix.View = Matrix.Transpose(m_Matrix.View)
        m_Matrix.World = Matrix.Transpose(m_Matrix.World)

        Dim bDesc As BufferDescription
        bDesc.Usage = ResourceUsage.Dynamic
        bDesc.SizeInBytes = Marshal.SizeOf(GetType(MatrixBufferType))
        bDesc.BindFlags = BindFlags.ConstantBuffer
        bDesc.CpuAccessFlags = CpuAccessFlags.Write

        m_MatrixBuffer = New Buffer(Me.m_Context.Device, bDesc)
        AddDisp(m_MatrixBuffer)
    End Sub

    ''' <summary>
    ''' Copies the engine colour component by component into a SlimDX Color4 and clears the
    ''' surface's render view.
    ''' </summary>
    Public Overrides Sub Clear(ByVal s As GraphicsEngine.GraphicsSurface, ByVal c As GraphicsEngine.ColorF)

        Dim d3s As D3D11Surface = DirectCast(s, D3D11Surface)
        Dim col4 As New Color4
        col4.Red = c.R
        col4.Green = c.G
        col4.Blue = c.B
        col4.Alpha = c.A

        Me.m_Context.ClearRenderTargetView(d3s.RenderView, col4)
    End Sub

    Public Overrides Sub EndRender()

    End Sub

    ''' <summary>
    ''' Draws one indexed model. It binds the texture and sampler, picks a blend state, fills the
    ''' pixel constants, builds the matrices and issues the draw. Requires BeginCompose to have set
    ''' the viewport and target.
    ''' </summary>
    Public Overrides Sub DrawModel(ByVal props As GraphicsEngine.GraphicsModelProperties)
        Dim d3s As D3D11Surface = DirectCast(props.Surface, D3D11Surface)
        If d3s Is Nothing Then
            Exit Sub
        End If


        Dim rt As D3D11RenderTarget = m_RenderTarget

        ' Depth is cleared before the transform check below, so it happens even when the draw then
        ' exits early.
        m_Context.ClearDepthStencilView(rt.DepthView, DepthStencilClearFlags.Depth, 1, 0)

        Dim pan As GraphicsEngine.GraphicsVector = m_RenderTarget.PanZoom
        ' Viewport size divided by zoom. For example, 1080 high at zoom 1 gives a Y of 1080.
        Dim pz As New GraphicsVector2(m_TargetViewport.Width / pan.Z, m_TargetViewport.Height / pan.Z)

        ' Every dimension is divided by the zoomed viewport height. For example, 540×270×0 at
        ' height 1080 gives a scale of (0.5, 0.25, 0).
        props.Transform.SetOwnerScale(New GraphicsEngine.GraphicsVector(props.Dimensions.X / pz.Y, props.Dimensions.Y / pz.Y, props.Dimensions.Z / pz.Y))

        Dim d3t As D3D11Transform = DirectCast(props.Transform.GetResource, D3D11Transform)

        If d3t Is Nothing Then
            Exit Sub
        End If


        Me.m_Context.PixelShader.SetShaderResource(d3s.ShaderView, 0)

        ' Other wrap values leave whatever sampler slot 0 last held.
        Select Case props.Wrap
            Case GraphicsWrap.Clamp
                Me.m_Context.PixelShader.SetSampler(m_ClampSampler, 0)
            Case GraphicsWrap.Mirror
                Me.m_Context.PixelShader.SetSampler(m_MirrorSampler, 0)
            Case GraphicsWrap.Wrap
                Me.m_Context.PixelShader.SetSampler(m_WrapSampler, 0)
        End Select


        Dim tgtpa As Single = 0

        Dim tgtpa2 As Single = 0


        ' tgtpa tells the shader the target's alpha type (0 premultiplied, 1 straight) and chooses
        ' the matching "over" blend. tgtpa2 does the same for the source surface.
        If m_RenderTarget.AlphaType = GraphicsEngine.GraphicsAlphaType.Premultiplied Then
            tgtpa = 0
            Me.m_Context.OutputMerger.BlendState = m_BlendStatePremultiplied
        Else
            tgtpa = 1
            Me.m_Context.OutputMerger.BlendState = m_BlendStateStraight

        End If

        If d3s.AlphaType = GraphicsEngine.GraphicsAlphaType.Premultiplied Then
            tgtpa2 = 0
        Else
            tgtpa2 = 1
        End If



        Dim replacemode As Single = 0

        ' Compositing mode overrides the blend chosen above. Replace also sets flag 1 for the
        ' shader; Additive changes only the blend state.
        If props.CompositingMode = GraphicsEngine.GraphicsCompositingMode.Replace Then
            Me.m_Context.OutputMerger.BlendState = m_BlendStateReplace
            replacemode = 1
        ElseIf props.CompositingMode = GraphicsEngine.GraphicsCompositingMode.Additive Then
            Me.m_Context.OutputMerger.BlendState = m_BlendStateAdditive
        End If

        Dim crop As Vector4 = m_DefaultCrop
        Dim cropfeather As Vector4 = Vector4.Zero


        ' Both dimensions must be positive because the feather is divided by them.
        If Not props.Crop Is Nothing AndAlso props.Dimensions.X > 0 And props.Dimensions.Y > 0 Then

            Dim rc As GraphicsRange = props.Crop.Range
            Dim rf As GraphicsRange = props.Crop.Feather
            Dim crct As New Vector4(rc.X0, rc.Y0, rc.X1, rc.Y1)
            ' The feather is converted from units of the model size to fractions. For example, 10
            ' on a width of 200 becomes 0.05; the range is passed as given.
            Dim ctf As New Vector4(rf.X0 / props.Dimensions.X, rf.Y0 / props.Dimensions.Y, rf.X1 / props.Dimensions.X, rf.Y1 / props.Dimensions.Y)

            'remap crop to shader, relative to crop
            crop = crct


            'then map crop feather in relation to the regular crop

            cropfeather = ctf

            ' The right and bottom feather may not exceed the crop. For example, a crop Z of 0.03
            ' with a feather Z of 0.05 clamps the feather to 0.03.
            If crop.Z - cropfeather.Z < 0 Then
                cropfeather.Z = crop.Z
            End If
            If crop.W - cropfeather.W < 0 Then
                cropfeather.W = crop.W
            End If

        End If

        Dim opa As Single = props.Opacity

        Dim maskmode As Single = 0
        ' Mask draws ignore opacity and draw at full strength. Crop mode tells the shader to
        ' sample the mask, with 2 meaning inverted; any other mode gives 0.
        If props.MaskMode = GraphicsMaskMode.Mask Then
            opa = 1
        ElseIf props.MaskMode = GraphicsMaskMode.Crop Then
            If props.MaskInverted Then
                maskmode = 2
            Else
                maskmode = 1
            End If
        End If

        UpdatePixelBuffer(New Vector4(opa, tgtpa, tgtpa2, replacemode), crop, cropfeather, New Vector4(maskmode, 0, 0, 0))

        'position
        Dim ofsx As Single = props.Location.Y
        ' ofsy carries the horizontal location and ofsx the vertical one, each shifted by the pan
        ' offset below.
        Dim ofsy As Single = props.Location.X


        ofsy = ofsy - pan.X
        ofsx = ofsx - pan.Y


        Dim ofswd As Single = props.Dimensions.X
        Dim ofsht As Single = props.Dimensions.Y

        ' Centre of the model in clip space. For example, width 1000, x 250 and model width 500
        ' give −1 + (500 + 500)/1000 = 0, the centre. yy does the same with the sign flipped.
        Dim xx As Single = -1 + (ofswd + ofsy * 2) / m_TargetViewport.Width
        Dim yy As Single = 1 - (ofsht + ofsx * 2) / m_TargetViewport.Height

        ' Depth is scaled by viewport height, the same measure used for the owner scale.
        Dim dz As Single = (props.Location.Z) / m_TargetViewport.Height

        xx *= pan.Z
        yy *= pan.Z


        ' Structure copy. Changes to mtx leave m_Matrix untouched unless written back.
        Dim mtx As MatrixBufferType = m_Matrix

        ' The transform's matrix is not transposed yet; it is transposed after the translations
        ' are applied.
        mtx.World = d3t.Matrix

        'if AR is different then update projection
        Dim ar As Single = m_TargetViewport.Width / m_TargetViewport.Height
        ' A positive per-draw aspect ratio overrides the viewport's.
        If props.AspectRatio > 0 AndAlso props.AspectRatio <> ar Then
            ar = props.AspectRatio
        End If

        ' Rebuilds projection and view only when the ratio changes, and caches them in m_Matrix
        ' for later draws with the same ratio.
        If ar <> m_MatrixAspectRatio Then

            'get transposed matrices
            Dim fov As Single = D3D11Helper.CreateProjectionDegrees(ar)

            mtx.Projection = Matrix.Transpose(D3D11Helper.CreateProjectionMatrix(ar, fov))
            mtx.View = Matrix.Transpose(D3D11Helper.CreateViewMatrix(D3D11Helper.CreateProjectionDistance(fov)))


            m_Matrix.Projection = mtx.Projection
            m_Matrix.View = mtx.View

            m_MatrixAspectRatio = ar

        End If


        ' Zoom moves the model in world space, with x scaled by the aspect ratio. Otherwise only
        ' depth goes into the world matrix, and the pan is applied after projection as a
        ' screen-space shift.
        If props.Perspective = GraphicsEngine.GraphicsPerspective.Zoom Then
            mtx.World = Matrix.Multiply(mtx.World, Matrix.Translation(xx * ar, yy, dz))
        Else
            'depth

            mtx.World = Matrix.Multiply(mtx.World, Matrix.Translation(0, 0, dz))

            'pan
            mtx.Projection = Matrix.Transpose(mtx.Projection)
            ' The projection is kept transposed, so it is transposed back, multiplied and
            ' transposed again.
            mtx.Projection = Matrix.Multiply(mtx.Projection, Matrix.Translation(xx, yy, 0))
            mtx.Projection = Matrix.Transpose(mtx.Projection)


        End If

        mtx.World = Matrix.Transpose(mtx.World)

        UploadMatrix(mtx)

        Dim d3vb As D3D11VertexBuffer = DirectCast(props.Buffer, D3D11VertexBuffer)

        ' The culling choice belongs to the vertex buffer, not to the draw properties.
        If d3vb.CullBack Then
            m_Context.Rasterizer.State = m_CullBack
        Else
            m_Context.Rasterizer.State = m_CullNone
        End If

        ' Reads the surface from the last EndDrawMask, so a mask must have been drawn earlier.
        If props.MaskMode = GraphicsEngine.GraphicsMaskMode.Crop Then
            m_Context.PixelShader.SetShaderResource(m_LastMaskSurface.ShaderView, 1)
        End If

        m_Context.InputAssembler.PrimitiveTopology = d3vb.Type
        m_Context.InputAssembler.SetVertexBuffers(0, d3vb.Binding)
        ' Indices are 32-bit unsigned, and the whole index count is drawn.
        m_Context.InputAssembler.SetIndexBuffer(d3vb.Index, Format.R32_UInt, 0)
        m_Context.DrawIndexed(d3vb.Count, 0, 0)

    End Sub

    ''' <summary>
    ''' Submits queued commands to the GPU without waiting for them.
    ''' </summary>
    Public Overrides Sub Flush()
        m_Context.Flush()


    End Sub

    ''' <summary>
    ''' CopyResource needs source and destination textures of matching size and format.
    ''' </summary>
    Public Overrides Sub CopySurface(ByVal src As GraphicsEngine.GraphicsSurface, ByVal dst As GraphicsEngine.GraphicsSurface)
        Dim d3sSrc As D3D11Surface = DirectCast(src, D3D11Surface)
        Dim d3sDst As D3D11Surface = DirectCast(dst, D3D11Surface)

        m_Context.CopyResource(d3sSrc.Texture, d3sDst.Texture)
    End Sub

    ''' <summary>
    ''' Copies the top-left area of the source, sized to the destination, into the destination's
    ''' origin, using mip level 0 of each.
    ''' </summary>
    Public Sub CopySurfaceRegion(ByVal src As GraphicsEngine.GraphicsSurface, ByVal dst As GraphicsEngine.GraphicsSurface)
        Dim d3sSrc As D3D11Surface = DirectCast(src, D3D11Surface)
        Dim d3sDst As D3D11Surface = DirectCast(dst, D3D11Surface)
        Dim rg As New ResourceRegion(0, 0, 0, dst.Size.Width, dst.Size.Height, 1)

        m_Context.CopySubresourceRegion(d3sSrc.Texture, 0, rg, d3sDst.Texture, 0, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Uploads the matrices with WriteDiscard and binds them to vertex shader slot 0.
    ''' </summary>
    Private Sub UploadMatrix(ByVal m As MatrixBufferType)

        Dim db As DataBox = Me.m_Context.MapSubresource(m_MatrixBuffer, MapMode.WriteDiscard, SlimDX.Direct3D11.MapFlags.None)

        db.Data.Write(m)

        Me.m_Context.UnmapSubresource(m_MatrixBuffer, 0)

        Me.m_Context.VertexShader.SetConstantBuffer(m_MatrixBuffer, 0)
    End Sub

    Public Overrides Sub DrawBitmap(ByVal props As GraphicsEngine.GraphicsBitmapProperties)

    End Sub

    Public Overrides Sub BeginRender(ByVal s As GraphicsEngine.GraphicsSurface)


    End Sub


    ''' <summary>
    ''' The caller's target is kept as the proxy, and drawing goes to the target it returns. That
    ''' target is cleared to its background colour and depth 1 before binding.
    ''' </summary>
    Public Overrides Sub BeginCompose(ByVal rt As GraphicsEngine.GraphicsRenderTarget)

        m_Composing = True

        Dim d3d As D3D11Device = DirectCast(Me.m_Device, D3D11Device)

        m_ProxyRenderTarget = DirectCast(rt, D3D11RenderTarget)

        rt = m_ProxyRenderTarget.GetActualRenderTarget()

        Clear(rt.Surface, rt.BackgroundColor)

        Dim d3rt As D3D11RenderTarget = DirectCast(rt, D3D11RenderTarget)

        m_Context.ClearDepthStencilView(d3rt.DepthView, DepthStencilClearFlags.Depth, 1, 0)
        Dim d3s As D3D11Surface = DirectCast(d3rt.Surface, D3D11Surface)

        Me.m_Context.OutputMerger.SetTargets(d3rt.DepthView, d3s.RenderView)


        Dim vs As GraphicsEngine.GraphicsSize = d3rt.ViewPortSize

        ' An empty viewport size falls back to the surface size.
        If vs = GraphicsEngine.GraphicsSize.Empty Then
            vs = d3s.Size
        End If

        m_TargetViewport = New Viewport(0, 0, vs.Width, vs.Height)
        ' MinZ stays at its default of 0, giving a depth range of 0 to 1.
        m_TargetViewport.MaxZ = 1

        m_Context.Rasterizer.SetViewports(m_TargetViewport)

        m_RenderTarget = DirectCast(rt, D3D11RenderTarget)

    End Sub

    ''' <summary>
    ''' Completes the proxy only if a composition has set one.
    ''' </summary>
    Public Overrides Sub EndCompose()


        If m_ProxyRenderTarget IsNot Nothing Then
            m_ProxyRenderTarget.CompleteRenderTarget()
        End If
        m_Composing = False

    End Sub


    Public Overrides Sub DrawText(ByVal t As GraphicsEngine.GraphicsText, ByVal x As Single, ByVal y As Single)

    End Sub

    Public Overrides Sub DrawRectangle(ByVal props As GraphicsEngine.GraphicsRectangleProperties)

    End Sub

    Public Overrides Sub FillRectangle(ByVal props As GraphicsEngine.GraphicsRectangleProperties)

    End Sub

    ''' <summary>
    ''' Public creation always makes a proxy target. CreateRenderTargetInternal lets other engine
    ''' code choose.
    ''' </summary>
    Public Overrides Function CreateRenderTarget(ByVal props As GraphicsEngine.GraphicsRenderTargetProperties) As GraphicsEngine.GraphicsRenderTarget
        Return CreateRenderTargetInternal(props, True)
    End Function

    Friend Function CreateRenderTargetInternal(ByVal props As GraphicsEngine.GraphicsRenderTargetProperties, ByVal proxy As Boolean) As GraphicsEngine.GraphicsRenderTarget
        Dim d3s As D3D11Surface = DirectCast(DirectCast(Me.m_Device, D3D11Device).CreateSurfaceInternal(GraphicsSurfaceProperties.Create(props), proxy), D3D11Surface)

        Dim d3r = New D3D11RenderTarget(DirectCast(m_Device, D3D11Device), d3s, props.Quality, props.AlphaType, proxy)

        Return d3r
    End Function

    ''' <summary>
    ''' ResolveSubresource collapses a possibly multisampled source into the destination. The format
    ''' is 8-bit BGRA unless the destination is Rgba64, which uses 16-bit unsigned normalised RGBA.
    ''' </summary>
    Public Sub CopyRenderTarget(ByVal src As GraphicsEngine.GraphicsRenderTarget, ByVal dst As GraphicsEngine.GraphicsSurface)
        Dim d3sSrc As D3D11Surface = DirectCast(src.Surface, D3D11Surface)
        Dim d3sDst As D3D11Surface = DirectCast(dst, D3D11Surface)
        Dim fmt As Format = Format.B8G8R8A8_UNorm
        If dst.Properties.PixelFormat = GraphicsEngine.GraphicsPixelFormat.Rgba64 Then
            fmt = Format.R16G16B16A16_UNorm
        End If


        m_Context.ResolveSubresource(d3sSrc.Texture, 0, d3sDst.Texture, 0, fmt)
    End Sub

    Public Overrides Sub DrawEllipse(ByVal props As GraphicsEngine.GraphicsEllipseProperties)

    End Sub

    Public Overrides Sub DrawLine(ByVal props As GraphicsEngine.GraphicsLineProperties)

    End Sub

    Public Overrides Sub FillEllipse(ByVal props As GraphicsEngine.GraphicsEllipseProperties)

    End Sub

    Public Overrides Sub DrawEffect(ByVal props As GraphicsEngine.GraphicsDrawEffectProperties)

    End Sub

    ''' <summary>
    ''' Requires an active composition, because the mask target comes from the proxy. The mask is
    ''' cleared to transparent black and depth 1, then bound for drawing.
    ''' </summary>
    Public Overrides Sub BeginDrawMask()


        Dim rt As D3D11RenderTarget = Me.m_ProxyRenderTarget.GetMaskRenderTarget()
        Dim s3 As D3D11Surface = DirectCast(rt.Surface, D3D11Surface)
        Me.m_Context.ClearDepthStencilView(rt.DepthView, DepthStencilClearFlags.Depth, 1, 0)
        Me.m_Context.ClearRenderTargetView(s3.RenderView, New Color4(0, 0, 0, 0))
        Me.m_Context.OutputMerger.SetTargets(rt.DepthView, s3.RenderView)

    End Sub

    ''' <summary>
    ''' Stores the completed mask for later Crop draws and rebinds the composition target without
    ''' clearing it.
    ''' </summary>
    Public Overrides Sub EndDrawMask()
        m_LastMaskSurface = m_ProxyRenderTarget.CompleteMask()

        Dim rt = m_RenderTarget
        Dim s3 As D3D11Surface = DirectCast(rt.Surface, D3D11Surface)

        Me.m_Context.OutputMerger.SetTargets(rt.DepthView, s3.RenderView)
    End Sub

    Public Overrides Sub DrawFillShape(ByVal props As GraphicsEngine.GraphicsDrawShapeProperties)

    End Sub

End Class
