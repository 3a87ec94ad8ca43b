''' <summary>
''' Holds three building blocks. GraphicsType pairs a reflected type with its GraphicsXMLAttribute
''' metadata and instantiates it through a composition constructor. GraphicsRenderTarget bundles a
''' surface with quality, alpha mode, pan/zoom, viewport size and background colour.
''' GraphicsResourceProperties builds a device resource lazily from its properties and rebuilds it
''' on the next GetResource after any property change. A resource marked Shared is left undisposed
''' when it is replaced or when its properties object is disposed.
''' </summary>
Public Class GraphicsType
    Private m_Attribute As GraphicsXMLAttribute
    Private m_Type As Type
    Public Sub New(ByVal t As Type, ByVal a As GraphicsXMLAttribute)
        m_Type = t
        m_Attribute = a
    End Sub

    Public ReadOnly Property DisplayName As String
        Get
            Return m_Attribute.TypeName
        End Get
    End Property

    Public ReadOnly Property EditorVisible As Boolean
        Get
            Return m_Attribute.EditorVisible
        End Get
    End Property

    Public ReadOnly Property Attribute As GraphicsXMLAttribute
        Get
            Return m_Attribute
        End Get
    End Property

    ''' <summary>
    ''' Scans the public constructors for one that takes exactly one parameter whose type name
    ''' matches GraphicsCompositionBase, and invokes it with c. It returns Nothing when no such
    ''' constructor exists. The match compares type names only, not type identity.
    ''' </summary>
    Public Function CreateObject(ByVal c As GraphicsCompositionBase) As GraphicsObject
        Dim constrs As System.Reflection.ConstructorInfo() = m_Type.GetConstructors()
        For Each constr In constrs
            Dim parameters As System.Reflection.ParameterInfo() = constr.GetParameters()
            If parameters.Length = 1 AndAlso parameters(0).ParameterType.Name = GetType(GraphicsCompositionBase).Name Then
                Return CType(constr.Invoke(New [Object]() {c}), GraphicsObject)
            End If
        Next
        Return Nothing
    End Function

End Class

Public Class GraphicsRenderTarget
    Inherits GraphicsBase

    Protected m_Quality As GraphicsQuality
    Protected m_Surface As GraphicsSurface
    Protected m_AlphaType As GraphicsAlphaType
    Protected m_PanZoom As GraphicsVector = New GraphicsVector(0, 0, 1)
    Protected m_BackgroundColor As ColorF = ColorF.Transparent
    Protected m_ViewPortSize As GraphicsSize
    Public Sub New(ByVal s As GraphicsSurface, ByVal quality As GraphicsQuality, ByVal alphaType As GraphicsAlphaType)
        m_Surface = s
        ' The alpha type passed in overwrites the surface's own setting, so the surface and the
        ' render target report the same value.
        m_Surface.AlphaType = alphaType
        m_Quality = quality
        m_AlphaType = alphaType

        AddDisp(m_Surface)

    End Sub

    Public Property ViewPortSize As GraphicsSize
        Get
            Return m_ViewPortSize
        End Get
        Set(ByVal value As GraphicsSize)
            m_ViewPortSize = value
        End Set
    End Property

    Public ReadOnly Property AlphaType As GraphicsAlphaType
        Get
            Return m_AlphaType
        End Get
    End Property

    Public ReadOnly Property Surface As GraphicsSurface
        Get
            Return m_Surface
        End Get
    End Property

    Public ReadOnly Property Quality As GraphicsQuality
        Get
            Return m_Quality
        End Get
    End Property

    Public ReadOnly Property PanZoom As GraphicsVector
        Get
            Return m_PanZoom
        End Get
    End Property

    Public Sub SetPanZoom(ByVal z As GraphicsVector)
        m_PanZoom = z
    End Sub

    Public Property BackgroundColor As ColorF
        Get
            Return m_BackgroundColor
        End Get
        Set(ByVal value As ColorF)
            m_BackgroundColor = value
        End Set
    End Property
End Class

Public Class GraphicsResource
    Inherits GraphicsBase

    ''' <summary>
    ''' When True, GraphicsResourceProperties skips disposing this resource both when it is replaced
    ''' and when the properties object is disposed.
    ''' </summary>
    Private m_Shared As Boolean

    Public Property [Shared] As Boolean
        Get
            Return m_Shared
        End Get
        Set(ByVal value As Boolean)
            m_Shared = value

        End Set
    End Property

End Class

Public MustInherit Class GraphicsResourceProperties
    Inherits GraphicsCompositionProperties
    Implements ICloneable
    Protected m_Resource As GraphicsResource
    ''' <summary>
    ''' Starts True so that the first GetResource call creates the resource.
    ''' </summary>
    Private m_ResoureChanged As Boolean = True

    Public MustOverride Function Clone() As Object Implements ICloneable.Clone

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    Public ReadOnly Property Composition As GraphicsCompositionBase
        Get
            Return m_Composition
        End Get
    End Property

    ''' <summary>
    ''' Builds a new resource only while the dirty flag is set. The old resource is disposed only
    ''' after its replacement exists, and only if it is not Shared. Because the flag is cleared
    ''' before CreateResource runs, an exception there leaves the flag cleared and m_Resource still
    ''' holding the previous resource.
    ''' </summary>
    Public Function GetResource() As GraphicsResource
        If m_ResoureChanged Then
            m_ResoureChanged = False
            Dim oldResource = m_Resource
            m_Resource = CreateResource()

            If oldResource IsNot Nothing Then
                If Not oldResource.Shared Then
                    oldResource.Dispose()
                End If
            End If

        End If
        Return m_Resource
    End Function

    ''' <summary>
    ''' Marking the resource dirty before the base call means any handler reached through the base
    ''' that calls GetResource gets a rebuilt resource.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        Invalidate()
        MyBase.OnPropertyChanged(e)
    End Sub

    Protected Sub Invalidate()
        m_ResoureChanged = True
    End Sub
    ''' <summary>
    ''' Follows the same Shared rule as GetResource, then clears the reference so it is not disposed
    ''' twice.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_Resource IsNot Nothing Then
            If Not m_Resource.Shared Then
                m_Resource.Dispose()
            End If
            m_Resource = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
    ''' <summary>
    ''' Builds the resource from the current property values; it is called only from GetResource.
    ''' </summary>
    Protected MustOverride Function CreateResource() As GraphicsResource
End Class
