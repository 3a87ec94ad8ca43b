''' <summary>
''' Composition instance within the renderer.
''' </summary>
Public Class GraphicsInstance
    Inherits GraphicsBase
    ''' <summary>
    ''' Declared WithEvents so that TimelinesCompleted can set m_PendingTimelineCompleted.
    ''' </summary>
    Private WithEvents m_Composition As GraphicsComposition
    ''' <summary>
    ''' Current window destination; its SizeChanged event invalidates the composition, and
    ''' SetWindowDestination replaces it.
    ''' </summary>
    Private WithEvents m_WindowDestination As GraphicsSwapChainDestination
    ''' <summary>
    ''' Grid overlay, composed beneath the document objects when GridVisible is True.
    ''' </summary>
    Dim m_Grid As GraphicsObject
    ''' <summary>
    ''' Pan and zoom start at (0, 0, 1); SetPanZoom never accepts a Z that is zero or negative.
    ''' </summary>
    Dim m_PanZoom As New GraphicsVector(0, 0, 1)
    Dim m_Document As GraphicsDocument
    Dim m_Factory As GraphicsFactory
    Dim m_Context As GraphicsContext
    Dim m_CompositionTarget As GraphicsRenderTarget
    Dim m_Destinations As New List(Of GraphicsDestination)
    ''' <summary>
    ''' Set by Compose when a frame has been composed and cleared by Present once that frame has
    ''' gone to the destinations.
    ''' </summary>
    Dim m_Invalidated As Boolean = False
    ''' <summary>
    ''' Safe-area overlay, composed above the document objects when SafeAreasVisible is True.
    ''' </summary>
    Dim m_SafeAreas As GraphicsObject
    Dim m_GridVisible As Boolean = False
    Dim m_SafeAreasVisible As Boolean = False
    ''' <summary>
    ''' Set when the composition's timelines complete, and cleared by the next Present that has no
    ''' new frame to deliver.
    ''' </summary>
    Dim m_PendingTimelineCompleted As Boolean = False
    ''' <summary>
    ''' Get or set whether the grid is visible.
    ''' </summary>
    Public Property GridVisible() As Boolean
        Get
            Return m_GridVisible
        End Get
        Set(value As Boolean)
            m_GridVisible = value
        End Set
    End Property
    ''' <summary>
    ''' Get or set whether the safe areas are visible.
    ''' </summary>
    Public Property SafeAreasVisible() As Boolean
        Get
            Return m_SafeAreasVisible
        End Get
        Set(value As Boolean)
            m_SafeAreasVisible = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the graphics factory this instance was created by.
    ''' </summary>
    Public ReadOnly Property Factory() As GraphicsFactory
        Get
            Return m_Factory
        End Get
    End Property
    ''' <summary>
    ''' Builds the composition, context, render target and both overlays on the dispatcher thread,
    ''' with the overlays sized to the document. The instance is only added to the renderer after
    ''' the pan zoom is applied.
    ''' </summary>
    Friend Sub New(f As GraphicsFactory, d As GraphicsDocument)
        m_Factory = f
        m_Document = d
        AddDisp(m_Document)
        Dim size As GraphicsSize = m_Document.Size
        GraphicsDispatcher.Current.Invoke(Sub()
                                              m_Composition = New GraphicsComposition(m_Factory.Device, m_Document)
                                              m_Context = m_Factory.Device.GetContext()
                                              m_CompositionTarget = m_Composition.CreateRenderTarget(GraphicsPixelFormat.BGRA)
                                              m_Grid = New GridObject(m_Composition)
                                              m_Grid.Width = size.Width
                                              m_Grid.Height = size.Height
                                              m_SafeAreas = New SafeAreaObject(m_Composition)
                                              m_SafeAreas.Width = size.Width
                                              m_SafeAreas.Height = size.Height
                                          End Sub)
        RefreshZoom()
        m_Factory.Renderer.AddInstance(Me)
    End Sub
    ''' <summary>
    ''' Update the document for the instance.
    ''' </summary>
    Public Sub UpdateDocument(d As GraphicsDocument)
        ' Replaces the stored document reference and sets an undo checkpoint; the composition
        ' created in the constructor is kept.
        m_Document = d
        m_Composition.Undo.Checkpoint()
    End Sub
    ''' <summary>
    ''' Current pan zoom for the instance.
    ''' </summary>
    Public ReadOnly Property PanZoom() As GraphicsVector
        Get
            Return m_PanZoom
        End Get
    End Property
    ''' <summary>
    ''' Set the pan zoom for the instance.
    ''' </summary>
    Public Sub SetPanZoom(z As GraphicsVector)
        ' VB And evaluates both sides. The change is applied only when the value differs and Z is
        ' positive, so (0, 0, 0) is ignored.
        If m_PanZoom <> z And z.Z > 0 Then
            m_PanZoom = z
            ' The overlays are reset to cover the document from the origin to its width and
            ' height, whatever the pan.
            Dim r As New GraphicsCubeF(GraphicsVector.Zero, New GraphicsVector(m_Document.Width, m_Document.Height, 0))
            m_Grid.Location = r.Location
            m_Grid.Dimensions = r.Dimensions
            m_SafeAreas.Location = r.Location
            m_SafeAreas.Dimensions = r.Dimensions
            RefreshZoom()
        End If
    End Sub
    ''' <summary>
    ''' Pushes the pan zoom to the render target and invalidates, so the next Compose draws a new
    ''' frame.
    ''' </summary>
    Private Sub RefreshZoom()
        m_CompositionTarget.SetPanZoom(m_PanZoom)
        Invalidate()
    End Sub
    ''' <summary>
    ''' Size of the instance.
    ''' </summary>
    Public ReadOnly Property Size() As GraphicsSize
        Get
            Return m_Document.Size
        End Get
    End Property
    ''' <summary>
    ''' Composition object for tree associated with the instance.
    ''' </summary>
    Public ReadOnly Property Composition() As GraphicsComposition
        Get
            Return m_Composition
        End Get
    End Property
    ''' <summary>
    ''' Composition render target for the instance.
    ''' </summary>
    Public ReadOnly Property Target() As GraphicsRenderTarget
        Get
            Return m_CompositionTarget
        End Get
    End Property
    ''' <summary>
    ''' Document associated with the instance.
    ''' </summary>
    Public ReadOnly Property Document() As GraphicsDocument
        Get
            Return m_Document
        End Get
    End Property
    ''' <summary>
    ''' Invalidate the composition
    ''' </summary>
    Public Sub Invalidate()
        m_Composition.Invalidate()
    End Sub
    ''' <summary>
    ''' Invalidate the composition and all layers
    ''' </summary>
    Public Sub InvalidateAll()
        ' Layers have compositions of their own, so each LayerObject and its composition are
        ' invalidated as well.
        m_Composition.Invalidate()
        For Each obj As GraphicsObject In m_Composition.Objects
            If TypeOf obj Is LayerObject Then
                Dim layer As LayerObject = CType(obj, LayerObject)
                layer.Invalidate(InvalidatedType.Render)
                layer.Composition.Invalidate()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Advances the clock before rendering. An exception is logged and does not reach the caller.
    ''' </summary>
    Friend Sub Render()
        Try
            m_Composition.GetClock().Tick()
            m_Composition.RenderObjects()
        Catch ex As Exception
            GraphicsLogging.WriteError(ex, "GraphicsInstance.Render")
        End Try
    End Sub
    Friend Sub Compose()
        ' Nothing is done unless the composition reports an invalidation, so Present then has no
        ' frame to deliver.
        If m_Composition.Invalidated <> 0 Then
            Try
                ' Set before drawing, so a frame is still presented if a step below throws.
                m_Invalidated = True
                ' The overlays draw into the context first; composing then puts the grid below the
                ' objects and the safe areas above them.
                If m_GridVisible = True Then
                    m_Grid.Render(m_Context)
                End If
                If m_SafeAreasVisible = True Then
                    m_SafeAreas.Render(m_Context)
                End If
                m_Composition.BeginCompose(m_CompositionTarget)
                If m_GridVisible = True Then
                    m_Composition.ComposeObject(m_Grid)
                End If
                m_Composition.ComposeObjects()
                If m_SafeAreasVisible = True Then
                    m_Composition.ComposeObject(m_SafeAreas)
                End If
                m_Composition.EndCompose()
            Catch ex As Exception
                GraphicsLogging.WriteError(ex, "GraphicsInstance.Compose")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Present a frame to connected graphics destination.
    ''' </summary>
    Friend Function Present() As Boolean
        ' Returns True only when a frame was delivered. Timeline completion is announced only on a
        ' call with no new frame, so it reaches the destinations after the last frame.
        If m_Invalidated = True Then
            Try
                ' Uses the same lock as AddDestination and RemoveDestination, so the list cannot
                ' change while it is walked.
                SyncLock m_Destinations
                    For Each dest As GraphicsDestination In m_Destinations
                        dest.FrameRendered(m_CompositionTarget)
                    Next
                End SyncLock
            Catch ex As Exception
                GraphicsLogging.WriteError(ex, "GraphicsInstance.Present")
            End Try
            m_Invalidated = False
            Return True
        Else
            If m_PendingTimelineCompleted = True Then
                m_PendingTimelineCompleted = False
                Try
                    SyncLock m_Destinations
                        For Each dest As GraphicsDestination In m_Destinations
                            dest.TimelineCompleted()
                        Next
                    End SyncLock
                Catch ex As Exception
                    GraphicsLogging.WriteError(ex, "GraphicsInstance.Present")
                End Try
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' Add a graphics destination.
    ''' </summary>
    Public Sub AddDestination(d As GraphicsDestination)
        SyncLock m_Destinations
            ' Adding a destination that is already in the list does nothing.
            If m_Destinations.Contains(d) = False Then
                m_Destinations.Add(d)
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Remove a graphics destination.
    ''' </summary>
    Public Sub RemoveDestination(d As GraphicsDestination)
        SyncLock m_Destinations
            If m_Destinations.Contains(d) = True Then
                m_Destinations.Remove(d)
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Set the window destination for the instance.
    ''' </summary>
    Public Sub SetWindowDestination(w As GraphicsWindow)
        ' Runs on the dispatcher thread. The old destination is removed before it is disposed, so
        ' Present never delivers to a disposed destination.
        GraphicsDispatcher.Current.Invoke(Sub()
                                              If m_WindowDestination IsNot Nothing Then
                                                  RemoveDestination(m_WindowDestination)
                                                  m_WindowDestination.Dispose()
                                                  m_WindowDestination = Nothing
                                              End If
                                              m_WindowDestination = New GraphicsSwapChainDestination(m_Factory.Device, w)
                                              AddDestination(m_WindowDestination)
                                          End Sub)
    End Sub
    ''' <summary>
    ''' Save a snapshot of the instance as an image.
    ''' </summary>
    Public Sub SaveSnapshot(filename As String)
        ' Captures at the composition's own size, without the grid.
        Using str As New IO.FileStream(filename, IO.FileMode.Create)
            Dim data() As Byte = CreateThumbnail(m_Composition.Size, False)
            str.Write(data, 0, data.Length)
        End Using
    End Sub
    ''' <summary>
    ''' Create a png thumbnail of the instance.
    ''' </summary>
    ''' <param name="sz">New size of the thumbnail</param>
    ''' <param name="grid">Whether to use the grid in the thumbnail</param>
    Public Function CreateThumbnail(sz As GraphicsSize, grid As Boolean) As Byte()
        ' Saves the overlay flags and pan zoom, then renders with the safe areas hidden, the grid
        ' only if asked for, zoom (0, 0, 1) and the editor hidden; Finally restores the saved
        ' state and invalidates again.
        Dim save_SafeAreasVisible As Boolean = SafeAreasVisible
        Dim save_GridVisible As Boolean = GridVisible
        Dim save_PanZoom As GraphicsVector = PanZoom
        Try
            SafeAreasVisible = False
            GridVisible = grid
            SetPanZoom(New GraphicsVector(0, 0, 1))
            GraphicsCompositionRenderBase.HideEditor = True
            ' Integer division, so this waits 66 ms.
            System.Threading.Thread.Sleep(1000 \ 15)
            Using dst As New GraphicsScaledDestination(m_Factory.Device, sz)
                AddDestination(dst)
                Try
                    ' Invalidates after the scaled destination is added, so the next composed
                    ' frame is delivered to it before GetData returns its bytes.
                    InvalidateAll()
                    Return dst.GetData()
                Finally
                    RemoveDestination(dst)
                End Try
            End Using
        Finally
            SafeAreasVisible = save_SafeAreasVisible
            GridVisible = save_GridVisible
            SetPanZoom(save_PanZoom)
            GraphicsCompositionRenderBase.HideEditor = False
            InvalidateAll()
        End Try
    End Function
    Protected Overrides Sub DisposeInternal()
        ' Leaves the renderer before its resources are released, so it is not rendered while being
        ' torn down.
        m_Factory.Renderer.RemoveInstance(Me)
        DisposeMTA()
        MyBase.DisposeInternal()
    End Sub
    Private Sub DisposeMTA()
        ' On an STA thread the method calls itself again through the dispatcher, so the disposal
        ' always runs on the other branch. The composition is disposed last, after the objects
        ' built from it.
        If GraphicsDispatcher.IsThreadSTA() Then
            GraphicsDispatcher.Current.Invoke(Sub()
                                                  DisposeMTA()
                                              End Sub)
        Else
            If m_Grid IsNot Nothing Then
                m_Grid.Dispose()
            End If
            If m_SafeAreas IsNot Nothing Then
                m_SafeAreas.Dispose()
            End If
            If m_CompositionTarget IsNot Nothing Then
                m_CompositionTarget.Dispose()
                m_CompositionTarget = Nothing
            End If
            If m_WindowDestination IsNot Nothing Then
                m_WindowDestination.Dispose()
                m_WindowDestination = Nothing
            End If
            If m_Composition IsNot Nothing Then
                m_Composition.Dispose()
                m_Composition = Nothing
            End If
        End If
    End Sub
    Private Sub m_WindowDestination_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_WindowDestination.SizeChanged
        Invalidate()
    End Sub
    ''' <summary>
    ''' Only records the event; Present passes it on later.
    ''' </summary>
    Private Sub m_Composition_TimelinesCompleted(ByVal sender As Object, ByVal e As EventArgs) Handles m_Composition.TimelinesCompleted
        m_PendingTimelineCompleted = True
    End Sub
End Class
