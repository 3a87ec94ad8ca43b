''' <summary>
''' Wraps a native Direct2D effect as an engine effect resource. SetInput binds a surface and
''' rebuilds the transform matrix through Resize. GetOutput wraps the effect's image, first passing
''' it through an affine translate effect whenever the offset is nonzero. For the cube-reflection
''' type, the input is swapped for an intermediate surface that Render refills by drawing the source
''' and masking it, so SetInput must come before both GetOutput and Render. GetOutput disposes the
''' surface it returned last time, and DisposeInternal releases the native effects, the output and
''' all reflection resources.
''' </summary>
Public Class D2D1Effect
    Inherits GraphicsEngine.GraphicsEffectResource

#Region "Variables"
    Private m_Effect As ID2D1Effect
    ''' <summary>
    ''' Surface last passed to SetInput, which is the reflection surface for cube reflection; Resize
    ''' and GetOutput read its rectangle, so both need SetInput to have run.
    ''' </summary>
    Private m_Input As D2D1EffectSurface
    Private m_Device As D2D1Device
    ''' <summary>
    ''' Created by GetOutput while the offset is nonzero and released once the offset is zero again.
    ''' </summary>
    Private m_Translate As ID2D1Effect
    ''' <summary>
    ''' Starts as the property offset; CreateReflectionOutput replaces it with the property offset
    ''' plus the source rectangle's origin.
    ''' </summary>
    Private m_Offset As GraphicsEngine.GraphicsVector2
    ''' <summary>
    ''' Last surface handed out by GetOutput; this class disposes it on the next call or on
    ''' disposal.
    ''' </summary>
    Private m_Output As D2D1EffectSurface
#End Region

#Region "Constructor"
    Public Sub New(ByVal d As GraphicsEngine.GraphicsDevice, ByVal effect As ID2D1Effect, ByVal props As GraphicsEngine.GraphicsEffectProperties)
        MyBase.New(props)
        m_Effect = effect
        m_Device = d
        m_Offset = props.Offset
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Effect As ID2D1Effect
        Get
            Return m_Effect
        End Get
    End Property
#End Region

#Region "Methods"
    Protected Overrides Sub DisposeInternal()
        If m_Effect IsNot Nothing Then
            Runtime.InteropServices.Marshal.ReleaseComObject(m_Effect)
            m_Effect = Nothing
        End If
        If m_Translate IsNot Nothing Then
            Runtime.InteropServices.Marshal.ReleaseComObject(m_Translate)
            m_Translate = Nothing
        End If
        If m_Output IsNot Nothing Then
            m_Output.Dispose()
            m_Output = Nothing
        End If
        ClearReflection()
        MyBase.DisposeInternal()
    End Sub

    Public Overrides Sub SetInput(ByVal index As Integer, ByVal src As GraphicsEngine.GraphicsEffectSurface)
        ' For cube reflection the effect never reads the caller's surface; it reads an
        ' intermediate surface that RenderReflection fills from the source.
        If m_Properties.Type = GraphicsEngine.GraphicsEffectType.CubeReflection Then
            src = CreateReflectionOutput(src)
        End If
        m_Input = src
        m_Effect.SetInput(index, m_Input.Image, True)
        ' Runs after m_Input is assigned because the matrices are built from its rectangle.
        Resize()
    End Sub

    Public Overrides Function GetOutput() As GraphicsEngine.GraphicsEffectSurface
        Dim img As ID2D1Image = Nothing
        m_Effect.GetOutput(img)
        ' The translate effect exists only while there is an offset, so a zero offset returns the
        ' effect's own output.
        If m_Offset <> GraphicsEngine.GraphicsVector2.Zero Then
            If m_Translate Is Nothing Then
                m_Translate = m_Device.Create2DAffineTransformEffect()
            End If

        Else
            If m_Translate IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(m_Translate)
                m_Translate = Nothing
            End If
        End If
        If m_Translate IsNot Nothing Then
            m_Input.GetRectangle()
            m_Translate.SetInput(0, img, True)
            ' The translate effect now holds the image as its input, so this reference can go, and
            ' img is reused for the translated output.
            Runtime.InteropServices.Marshal.ReleaseComObject(img)
            img = Nothing
            Dim m As D2D1_MATRIX_3X2_F = New D2D1_MATRIX_3X2_F()
            ' A pure shift: for an offset of (10, 25) the output moves 10 right and 25 down.
            D2D1.D2D1MakeTranslationMatrix(m_Offset.X, m_Offset.Y, m)
            SetEffectMatrix(m_Translate, m)
            m_Translate.GetOutput(img)
        End If
        ' Each call disposes the surface from the previous call, so callers must not keep using an
        ' older output.
        If m_Output IsNot Nothing Then
            m_Output.Dispose()
            m_Output = Nothing
        End If
        ' The new surface owns img, so disposing it releases the image.
        m_Output = New D2D1EffectSurface(m_Device.GetContext(), img, Nothing, True)
        Return m_Output
    End Function
#End Region

#Region "Cube Reflection"
    Private m_ReflectionSurface As D2D1Surface
    Private m_ReflectionOutput As D2D1EffectSurface
    Private m_ReflectionInput As D2D1Surface
    Private m_ReflectionBitmap As D2D1Bitmap
    Private m_ReflectionBrush As D2D1BitmapBrush
    Private m_ReflectionRectangle As GraphicsEngine.GraphicsRectangleF
    Private m_ReflectionSource As D2D1EffectSurface

    ''' <summary>
    ''' Builds two dynamic B8G8R8A8 surfaces the size of the source bounds. The source is drawn into
    ''' m_ReflectionInput, which a bitmap brush samples, and the masked result lands in
    ''' m_ReflectionSurface, the surface the effect receives.
    ''' </summary>
    Private Function CreateReflectionOutput(ByVal input As D2D1EffectSurface) As D2D1EffectSurface
        ClearReflection()
        Dim rc As GraphicsEngine.GraphicsRectangleF = input.GetRectangle()
        Dim props As New GraphicsEngine.GraphicsSurfaceProperties()
        ' CInt rounds fractional bounds, so a 100.6 by 50.2 source gives a 101 by 50 surface.
        props.Size = New GraphicsEngine.GraphicsSize(CInt(rc.Width), CInt(rc.Height))
        props.Type = GraphicsEngine.GraphicsSurfaceType.Dynamic
        props.PixelFormat = GraphicsEngine.GraphicsPixelFormat.B8G8R8A8
        ' The surfaces start at 0,0, so the source origin is added to put the output back where
        ' the source was; a source at (10, 20) with offset (0, 5) gives a translation of (10, 25).
        m_Offset.X = m_Properties.Offset.X + rc.X
        m_Offset.Y = m_Properties.Offset.Y + rc.Y
        m_ReflectionSource = input
        m_ReflectionSurface = DirectCast(m_Device.CreateSurface(props), D2D1Surface)
        m_ReflectionInput = DirectCast(m_Device.CreateSurface(props), D2D1Surface)
        m_ReflectionBitmap = DirectCast(m_Device.CreateBitmap(m_ReflectionInput), D2D1Bitmap)
        Dim bp As New GraphicsEngine.GraphicsBrushProperties()
        m_ReflectionBrush = m_Device.CreateBitmapBrushInternal(m_ReflectionBitmap, bp)
        ' Fill area in surface coordinates, covering the whole surface.
        m_ReflectionRectangle = New GraphicsEngine.GraphicsRectangleF(0, 0, rc.Width, rc.Height)
        m_ReflectionOutput = DirectCast(m_Device.CreateEffectsSurface(m_ReflectionSurface), D2D1EffectSurface)
        Return m_ReflectionOutput
    End Function

    ''' <summary>
    ''' Runs before each rebuild and on disposal, releasing the previous reflection surfaces, bitmap
    ''' and brush.
    ''' </summary>
    Private Sub ClearReflection()
        If m_ReflectionSurface IsNot Nothing Then
            m_ReflectionSurface.Dispose()
            m_ReflectionSurface = Nothing
        End If
        If m_ReflectionOutput IsNot Nothing Then
            m_ReflectionOutput.Dispose()
        End If
        If m_ReflectionBitmap IsNot Nothing Then
            m_ReflectionBitmap.Dispose()
            m_ReflectionBitmap = Nothing
        End If
        If m_ReflectionBrush IsNot Nothing Then
            m_ReflectionBrush.Dispose()
            m_ReflectionBrush = Nothing
        End If
        If m_ReflectionInput IsNot Nothing Then
            m_ReflectionInput.Dispose()
            m_ReflectionInput = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Both surfaces are cleared to transparent so nothing from the previous frame remains. The
    ''' source is drawn into the input surface, and then the brush over that surface is filled,
    ''' through an opacity mask chosen by Depth, into the surface the effect reads.
    ''' </summary>
    Private Sub RenderReflection()
        Dim ctx As D2D1Context = m_Device.GetContext()
        ctx.Clear(m_ReflectionSurface, GraphicsEngine.ColorF.Transparent)
        ctx.Clear(m_ReflectionInput, GraphicsEngine.ColorF.Transparent)
        Dim props As New GraphicsEngine.GraphicsDrawEffectProperties()
        props.Surface = m_ReflectionSource
        ctx.BeginRender(m_ReflectionInput)
        ctx.DrawEffect(props)
        ctx.EndRender()

        Dim m As D2D1Bitmap = m_Device.GetOpacityMask(m_Properties.Depth)

        ctx.BeginRender(m_ReflectionSurface)
        ctx.FillOpacityMask(m, m_ReflectionBrush, m_ReflectionRectangle)
        ctx.EndRender()
    End Sub

    Public Overrides Sub Render()
        ' Only set by a cube-reflection SetInput, so other effect types do nothing here.
        If m_ReflectionSource IsNot Nothing Then
            RenderReflection()
        End If
    End Sub

#End Region

#Region "Resize"
    ''' <summary>
    ''' Rebuilds the effect's transform matrix from the input bounds; types not listed keep their
    ''' current settings.
    ''' </summary>
    Protected Sub Resize()
        Dim rc As GraphicsEngine.GraphicsRectangleF = m_Input.GetRectangle()
        Select Case m_Properties.Type
            Case GraphicsEngine.GraphicsEffectType.SkewTransform
                Dim m As D2D1_MATRIX_3X2_F = New D2D1_MATRIX_3X2_F()
                Dim p As New D2D1_POINT_2F()
                ' The skew pivots on the input centre shifted by CenterOffset, so a 200 by 100
                ' input with zero offset pivots at (100, 50); the X angle is negated before use.
                p.x = rc.Width / 2 + m_Properties.CenterOffset.X
                p.y = rc.Height / 2 + m_Properties.CenterOffset.Y
                D2D1.D2D1MakeSkewMatrix(-m_Properties.Angle.X, m_Properties.Angle.Y, p, m)
                SetEffectMatrix(m_Effect, m)

                Return
            Case GraphicsEngine.GraphicsEffectType.FlipHorizontal
                ' A half-turn about the X axis negates y, mirroring rows top to bottom, and the
                ' combined -Height translation moves the mirrored image by one input height.
                Dim m_Flip As D2D1_MATRIX_4X4_F = D2D1_MATRIX_4X4_F.RotationX(180)
                Dim m_Translate As D2D1_MATRIX_4X4_F = If(D2D1_MATRIX_4X4_F.Translation(0, -rc.Height, 0), New D2D1_MATRIX_4X4_F())
                Dim m_Result As New D2D1_MATRIX_4X4_F()
                m_Result.Multiply(m_Translate, m_Flip)
                SetEffectMatrix(m_Effect, m_Result)

                Return
            Case GraphicsEngine.GraphicsEffectType.FlipVertical
                ' The same pattern on the other axis: a half-turn about Y negates x, and the
                ' -Width translation shifts the image by one input width.
                Dim m_Flip As D2D1_MATRIX_4X4_F = D2D1_MATRIX_4X4_F.RotationY(180)
                Dim m_Translate As D2D1_MATRIX_4X4_F = If(D2D1_MATRIX_4X4_F.Translation(-rc.Width, 0, 0), New D2D1_MATRIX_4X4_F())
                Dim m_Result As New D2D1_MATRIX_4X4_F()
                m_Result.Multiply(m_Translate, m_Flip)
                SetEffectMatrix(m_Effect, m_Result)

                Return
            Case GraphicsEngine.GraphicsEffectType.CubeReflection
                Dim m_Flip As D2D1_MATRIX_4X4_F = D2D1_MATRIX_4X4_F.RotationX(180)
                ' Uses twice the height, so a 100-high input is shifted by 200 rather than the 100
                ' used by the plain row flip.
                Dim m_Translate As D2D1_MATRIX_4X4_F = If(D2D1_MATRIX_4X4_F.Translation(0, -rc.Height * 2, 0), New D2D1_MATRIX_4X4_F())
                Dim m_Result As New D2D1_MATRIX_4X4_F()
                m_Result.Multiply(m_Translate, m_Flip)
                SetEffectMatrix(m_Effect, m_Result)
                Return
        End Select
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Copies the matrix into unmanaged memory and sets it on the effect as property index 2 of 3x2
    ''' type; the buffer is freed right after because SetValue copies the bytes.
    ''' </summary>
    Private Sub SetEffectMatrix(e As ID2D1Effect, ByVal m As D2D1_MATRIX_3X2_F)
        Dim ptr As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(Runtime.InteropServices.Marshal.SizeOf(m))

        Runtime.InteropServices.Marshal.StructureToPtr(m, ptr, False)

        e.SetValue(2, D2D1_PROPERTY_TYPE.D2D1_PROPERTY_TYPE_MATRIX_3X2, ptr, Runtime.InteropServices.Marshal.SizeOf(m))
        Runtime.InteropServices.Marshal.FreeCoTaskMem(ptr)
    End Sub

    ''' <summary>
    ''' 4x4 overload, used by the flip and reflection cases.
    ''' </summary>
    Private Sub SetEffectMatrix(e As ID2D1Effect, ByVal m As D2D1_MATRIX_4X4_F)
        Dim ptr As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(Runtime.InteropServices.Marshal.SizeOf(m))

        Runtime.InteropServices.Marshal.StructureToPtr(m, ptr, False)

        e.SetValue(2, D2D1_PROPERTY_TYPE.D2D1_PROPERTY_TYPE_MATRIX_4X4, ptr, Runtime.InteropServices.Marshal.SizeOf(m))
        Runtime.InteropServices.Marshal.FreeCoTaskMem(ptr)
    End Sub
#End Region
End Class

''' <summary>
''' Wraps a Direct2D image as an effect surface, optionally owning it, and works out its bounds only
''' when first asked.
''' </summary>
Public Class D2D1EffectSurface
    Inherits GraphicsEngine.GraphicsEffectSurface

#Region "D2D1EffectSurface"
    Private m_Image As ID2D1Image
    Private m_Context As D2D1Context
    ''' <summary>
    ''' When True, disposal releases m_Image; GetOutput sets it so that each output surface frees
    ''' its own image.
    ''' </summary>
    Private m_TakeOwnership As Boolean = False
    Private m_Rectangle As GraphicsEngine.GraphicsRectangleF
#End Region

#Region "Constructor"
    Public Sub New(ByVal ctx As D2D1Context, ByVal i As ID2D1Image, ByVal rec As GraphicsEngine.GraphicsRectangleF, ByVal takeOwnership As Boolean)
        m_Context = ctx
        m_Image = i
        m_TakeOwnership = takeOwnership
        m_Rectangle = rec
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property Image As ID2D1Image
        Get
            Return m_Image
        End Get
    End Property
#End Region

#Region "Methods"
    Public Overrides Function GetRectangle() As GraphicsEngine.GraphicsRectangleF
        ' An Empty rectangle means no bounds were given, so they are asked of the context once and
        ' cached; later changes to the image are not picked up.
        If m_Rectangle = GraphicsEngine.GraphicsRectangleF.Empty Then
            m_Rectangle = m_Context.GetRectangle(m_Image)
        End If
        Return m_Rectangle
    End Function
    Protected Overrides Sub DisposeInternal()
        If m_TakeOwnership AndAlso m_Image IsNot Nothing Then
            Runtime.InteropServices.Marshal.ReleaseComObject(m_Image)
            m_Image = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
#End Region

End Class
