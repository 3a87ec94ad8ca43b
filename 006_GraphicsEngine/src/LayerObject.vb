''' <summary>
''' Groups child objects in a nested layer composition that this object owns and renders as its own
''' content. The composition is created in the constructor and kept at the object's width and
''' height. It is rendered in OnRender, and asked to update the surface when that surface is
''' missing, replaced or resized. Moves and resizes made while editing shift the children against
''' the layer's origin so they stay in place visually. CropLayer shrinks the layer to its children's
''' extent. New layers start locked.
''' </summary>
<GraphicsXMLAttribute("Layer", False)> _
Public Class LayerObject
    Inherits GraphicsObject

    Public Const COMPOSITION_PROPERTY As String = "Composition"

    Private m_CompositionRender As GraphicsCompositionLayer
    Private m_SurfaceInvalidated As Boolean = False

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        ' Also stores the composition as a property, so assigning it later goes through
        ' OnPropertyChanged.
        AddProperty(COMPOSITION_PROPERTY, GetType(GraphicsCompositionLayer))

        m_CompositionRender = New GraphicsCompositionLayer(c)
        m_CompositionRender.SetOwner(Me)
        m_CompositionRender.Resize(New GraphicsSize(Width, Height))

        GetProperty(COMPOSITION_PROPERTY).Value = m_CompositionRender
    End Sub

    ''' <summary>
    ''' New layers start locked, so SetEditBounds and EditResize ignore edits until the layer is
    ''' unlocked.
    ''' </summary>
    Protected Overloads Overrides Function GetDefaultLockedValue() As Boolean
        Return True
    End Function

    Protected Overrides Sub CreateSurface()
        ' Re-targets when there is no surface, after the composition property was swapped, or when
        ' the surface size no longer matches the composition.
        If m_Surface Is Nothing OrElse m_SurfaceInvalidated _
            OrElse m_Surface.Size <> m_CompositionRender.Size Then
            m_SurfaceInvalidated = False
            m_CompositionRender.UpdateRenderTarget(m_Surface)
        End If
    End Sub

    Public ReadOnly Property Composition() As GraphicsCompositionLayer
        Get
            Return m_CompositionRender
        End Get
    End Property

    Public Overrides Function GetEditBounds() As GraphicsCubeF
        Return MyBase.GetEditBounds()
    End Function

    Public Overrides Sub SetEditBounds(ByVal c As GraphicsCubeF)
        ' Sets location and dimensions directly instead of passing them to the base.
        If Not Locked Then
            Location = c.Location
            Dimensions = c.Dimensions
        End If
    End Sub

    Public Overrides Sub EditResize(ByVal c As GraphicsCubeF)
        If Not Locked Then
            Dim b As GraphicsCubeF = GetEditBounds()
            Dim o As GraphicsVector = New GraphicsVector(c.X - b.X, _
                                                         c.Y - b.Y, _
                                                         c.Z - b.Z)
            Dim d As New GraphicsCubeF(o, New GraphicsVector(c.Width - b.Width, _
                                                             c.Height - b.Height, _
                                                             c.Depth - b.Depth))

            Dim g() As GraphicsObject = m_CompositionRender.Objects

            ' Only a moved origin needs the children adjusted; a pure size change leaves them as
            ' they are.
            If d.Location <> GraphicsVector.Zero Then
                For Each g1 As GraphicsObject In g
                    Dim lck As Boolean = g1.Locked
                    ' Unlocks each child just for the move and restores its lock afterwards, so
                    ' locked children are moved too.
                    g1.Locked = False

                    Dim p As GraphicsVector = g1.Location
                    ' Shifts opposite to the layer so children keep their place on screen, e.g.
                    ' moving the left edge from 100 to 80 gives d.X = -20 and adds 20 to each
                    ' child's X; Z is not adjusted.
                    p.X -= d.X
                    p.Y -= d.Y

                    g1.SetEditLocation(p)

                    g1.Locked = lck
                Next
            End If

            MyBase.EditResize(c)
        End If
    End Sub

    Protected Overrides Sub OnRender(ByVal ctx As GraphicsContext)
        If m_CompositionRender IsNot Nothing Then
            m_CompositionRender.Render()
        End If
    End Sub

    Protected Overrides Sub OnCompose(ByVal ctx As GraphicsContext)
        MyBase.OnCompose(ctx)
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        Dim p As GraphicsProperty = e.Property

        If p.Name = DIMENSIONS_PROPERTY Then
            ' Keeps the nested composition the same size as the layer.
            m_CompositionRender.Resize(New GraphicsSize(Width, Height))
        ElseIf p.Name = COMPOSITION_PROPERTY Then
            m_CompositionRender = CType(GetProperty(COMPOSITION_PROPERTY).Value, GraphicsCompositionLayer)
            ' Forces CreateSurface to re-target the newly assigned composition.
            m_SurfaceInvalidated = True
        End If

        MyBase.OnPropertyChanged(e)
    End Sub

    Protected Overrides Sub DisposeInternal()
        ' Base disposal runs before the owned composition is disposed.
        MyBase.DisposeInternal()

        If m_CompositionRender IsNot Nothing Then
            m_CompositionRender.Dispose()
            m_CompositionRender = Nothing
        End If
    End Sub

    Public Sub CropLayer()
        Dim r As GraphicsComposition = m_Composition.GetRootComposition()

        If r IsNot Nothing Then
            ' Lets a pending render finish, bounded by 500, before the children's extent is
            ' measured.
            r.Editor.WaitForRender(500)
        End If

        Dim ext As GraphicsRectangleF = GetExtent(m_CompositionRender.Objects, True)

        ' A negative origin is clamped to 0 and the overhang removed from the size, e.g. an extent
        ' at X -10 with width 200 becomes X 0 with width 190.
        If ext.X < 0 Then
            ext.Width += ext.X
            ext.X = 0
        End If

        If ext.Y < 0 Then
            ext.Height += ext.Y
            ext.Y = 0
        End If

        ' The layer moves to the extent's origin and takes its size.
        Me.X += ext.X
        Me.Y += ext.Y
        Me.Width = ext.Width
        Me.Height = ext.Height

        ' Children are shifted by the same offset that the layer was moved by.
        For Each c1 As GraphicsObject In m_CompositionRender.Objects
            c1.X -= ext.X
            c1.Y -= ext.Y
        Next
    End Sub
End Class
