''' <summary>
''' A composition that draws its objects into its own offscreen render target, which the owning
''' object can then use. Render does nothing until UpdateRenderTarget has created a target. That
''' needs a positive width and height, and either some objects or AlwaysCreateRenderTarget.
''' UpdateRenderTarget replaces the target, returns its surface through s, and invalidates both the
''' layer and its owner. Render then renders the objects and recomposes only while the layer is
''' invalidated. Equality between layers is by reference.
''' </summary>
<GraphicsXMLAttribute("Composition", True)>
Public Class GraphicsCompositionLayer
    Inherits GraphicsCompositionRenderBase
    Private m_Owner As GraphicsObject
    Protected m_RenderTarget As GraphicsRenderTarget
    Protected m_AlwaysCreateRenderTarget As Boolean = False
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    Public Sub SetOwner(ByVal l As GraphicsObject)
        m_Owner = l
    End Sub

    Public Property AlwaysCreateRenderTarget As Boolean
        Get
            Return m_AlwaysCreateRenderTarget
        End Get
        Set(ByVal value As Boolean)
            m_AlwaysCreateRenderTarget = value
        End Set
    End Property

    ''' <summary>
    ''' Defined through =, which compares references, so two distinct layers are never equal
    ''' whatever their content.
    ''' </summary>
    Public Shared Operator <>(x As GraphicsCompositionLayer, y As GraphicsCompositionLayer) As Boolean
        If (x = y) Then Return False Else Return True
    End Operator

    Public Shared Operator =(x As GraphicsCompositionLayer, y As GraphicsCompositionLayer) As Boolean
        Return Object.ReferenceEquals(x, y)
    End Operator

    Public Overrides Function GetOwner() As GraphicsObject
        Return m_Owner
    End Function

    ''' <summary>
    ''' s is ByRef so the caller receives the new surface; when no target is created, s is left
    ''' unchanged.
    ''' </summary>
    Public Sub UpdateRenderTarget(ByRef s As GraphicsSurface)
        If Width > 0 AndAlso Height > 0 Then
            Dim s1 As GraphicsObject() = m_Objects
            If m_AlwaysCreateRenderTarget OrElse (s1 IsNot Nothing AndAlso s1.Length > 0) Then
                ' The previous target is kept until the new surface has been handed out, and only
                ' then disposed.
                Dim r As GraphicsRenderTarget = m_RenderTarget
                m_RenderTarget = CreateRenderTarget(GraphicsPixelFormat.BGRA)
                m_RenderTarget.ViewPortSize = m_Parent.Size


                s = m_RenderTarget.Surface
                If r IsNot Nothing Then r.Dispose()
                Invalidate()
                If m_Owner IsNot Nothing Then
                    m_Owner.Invalidate(InvalidatedType.Render)
                End If
            End If
        End If
    End Sub

    Public Sub Render()
        If m_RenderTarget IsNot Nothing Then
            RenderObjects()
            ' Rendering the objects always runs, but composing into the target is skipped while
            ' nothing is invalidated.
            If m_Invalidated <> 0 Then
                BeginCompose(m_RenderTarget)
                ComposeObjects()
                EndCompose()
            End If
        End If
    End Sub

    Protected Overrides Sub DisposeInternal()
        If m_RenderTarget IsNot Nothing Then
            m_RenderTarget.Dispose()
            m_RenderTarget = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub
End Class
