Imports GraphicsEngine
Imports C1.Win.C1Ribbon

''' <summary>
''' Home › Arrange: z-order, align to the composition, dock, and grouping the selection into a new
''' layer. Each change is one undo step.
''' </summary>
Public Class UIArrangeManager
    Inherits UIManagerBase

    ''' <summary>
    ''' Invalidated by Refresh after every change so the preview redraws.
    ''' </summary>
    Private m_Preview As Control
    ''' <summary>
    ''' Set after construction through SetObjectManager and may stay Nothing. Refresh then skips
    ''' notifying it.
    ''' </summary>
    Private m_ObjectManager As UIObjectsManager
    Private WithEvents m_BringForward As RibbonSplitButton
    Private WithEvents m_SendBackward As RibbonSplitButton
    Private WithEvents m_Group As RibbonButton
    ''' <summary>
    ''' Maps each button to its alignment so one shared handler serves all six, keyed by the sender.
    ''' m_Dock does the same for docking.
    ''' </summary>
    Private m_Align As New Dictionary(Of RibbonButton, GraphicsAlign)
    Private m_Dock As New Dictionary(Of RibbonButton, GraphicsDock)
    ''' <summary>
    ''' The context-menu entries made in SetupContextMenu, kept so UpdateUI can enable and disable
    ''' them along with the groups.
    ''' </summary>
    Private m_ContextItems As New List(Of ToolStripItem)

    Public Sub New(preview As Control, bringForward As RibbonSplitButton, sendBackward As RibbonSplitButton, _
                   alignLeft As RibbonButton, alignCenter As RibbonButton, alignRight As RibbonButton, _
                   alignTop As RibbonButton, alignMiddle As RibbonButton, alignBottom As RibbonButton, _
                   dockTop As RibbonButton, dockFill As RibbonButton, dockLeft As RibbonButton, dockRight As RibbonButton, dockBottom As RibbonButton, _
                   groups() As RibbonGroup, cmdGroup As RibbonButton, mnuAlign As RibbonMenu, mnuDock As RibbonMenu)
        m_Preview = preview
        m_Groups = groups
        m_BringForward = bringForward
        m_SendBackward = sendBackward
        m_Group = cmdGroup
        m_Align.Add(alignLeft, GraphicsAlign.Left)
        m_Align.Add(alignCenter, GraphicsAlign.Center)
        m_Align.Add(alignRight, GraphicsAlign.Right)
        m_Align.Add(alignTop, GraphicsAlign.Top)
        m_Align.Add(alignMiddle, GraphicsAlign.Middle)
        m_Align.Add(alignBottom, GraphicsAlign.Bottom)
        m_Dock.Add(dockTop, GraphicsDock.Top)
        m_Dock.Add(dockFill, GraphicsDock.Fill)
        m_Dock.Add(dockLeft, GraphicsDock.Left)
        m_Dock.Add(dockRight, GraphicsDock.Right)
        m_Dock.Add(dockBottom, GraphicsDock.Bottom)
        For Each b As RibbonButton In m_Align.Keys
            AddHandler b.Click, AddressOf Align_Click
        Next
        For Each b As RibbonButton In m_Dock.Keys
            AddHandler b.Click, AddressOf Dock_Click
        Next
        ' The split button's own click moves one step, while its drop-down entry moves all the
        ' way. The entry is added only while the drop-down is empty, so it is never duplicated.
        If m_BringForward.Items.Count = 0 Then AddHandler CType(m_BringForward.Items.Add("Bring to Front"), RibbonButton).Click, Sub() Arrange("Bring to Front", Sub(c, o) c.MoveToFront(o))
        If m_SendBackward.Items.Count = 0 Then AddHandler CType(m_SendBackward.Items.Add("Send to Back"), RibbonButton).Click, Sub() Arrange("Send to Back", Sub(c, o) c.MoveToBack(o))
        UpdateUI()
    End Sub

    Public Sub SetObjectManager(m As UIObjectsManager)
        m_ObjectManager = m
    End Sub

    Protected Overrides Sub UpdateUI()
        ' Arranging is enabled when something is selected and the first selected object is not a
        ' layer.
        Dim enabled As Boolean = m_Objects.Length > 0 AndAlso Not TypeOf m_Objects(0) Is LayerObject
        SetGroups(enabled)
        For Each i As ToolStripItem In m_ContextItems
            i.Enabled = enabled
        Next
    End Sub

    Public Overrides Sub SetupContextMenu(ctx As ContextMenuStrip)
        ctx.Items.Add("-")
        m_ContextItems.Add(ctx.Items.Add("Bring to Front", Nothing, Sub() Arrange("Bring to Front", Sub(c, o) c.MoveToFront(o))))
        m_ContextItems.Add(ctx.Items.Add("Send to Back", Nothing, Sub() Arrange("Send to Back", Sub(c, o) c.MoveToBack(o))))
    End Sub

    ''' <summary>
    ''' Records one undo entry for the ZIndex property, then applies the move to each selected
    ''' object within its own owning composition, in selection order.
    ''' </summary>
    Private Sub Arrange(description As String, a As Action(Of GraphicsCompositionRenderBase, GraphicsObject))
        Dim oo() As GraphicsObject = GetAllObjects()
        If oo Is Nothing Then Return
        AddUndo(description, "ZIndex", False)
        For Each o As GraphicsObject In oo
            a(DirectCast(o.OwnerComposition, GraphicsCompositionRenderBase), o)
        Next
        Refresh()
    End Sub

    Private Sub m_BringForward_Click(sender As Object, e As EventArgs) Handles m_BringForward.Click
        Arrange("Bring Forward", Sub(c, o) c.MoveForward(o))
    End Sub

    Private Sub m_SendBackward_Click(sender As Object, e As EventArgs) Handles m_SendBackward.Click
        Arrange("Send Backward", Sub(c, o) c.MoveBack(o))
    End Sub

    ''' <summary>
    ''' Moves each selected object so its bounds sit at that edge or centre of its composition.
    ''' </summary>
    Private Sub Align_Click(sender As Object, e As EventArgs)
        Dim oo() As GraphicsObject = GetAllObjects()
        If oo Is Nothing Then Return
        ' All moves happen inside this one Using scope so they form a single Align undo step.
        Using CreateUndoMulti("Align")
            For Each o As GraphicsObject In oo
                Dim r As GraphicsRectangleF = o.Bounds
                ' Align returns where the bounds should go, and the location is shifted by the
                ' difference because bounds and location can differ. With bounds X 30 and location
                ' X 20, aligning left to 0 sets location X to 20 + (0 - 30) = -10.
                Dim n As GraphicsRectangleF = DirectCast(o.OwnerComposition, GraphicsCompositionRenderBase).Align(m_Align(sender), r)
                Dim l As GraphicsVector = o.Location
                l.X += n.X - r.X
                l.Y += n.Y - r.Y
                o.Location = l
            Next
        End Using
        Refresh()
    End Sub

    Private Sub Dock_Click(sender As Object, e As EventArgs)
        Dim oo() As GraphicsObject = GetAllObjects()
        If oo Is Nothing Then Return
        Using CreateUndoMulti("Dock")
            For Each o As GraphicsObject In oo
                ' Each object works out its own docked position from the chosen dock value.
                o.Dock(m_Dock(sender))
            Next
        End Using
        Refresh()
    End Sub

    ''' <summary>
    ''' Moves the selected objects into a new layer placed above their own.
    ''' </summary>
    Private Sub m_Group_Click(sender As Object, e As EventArgs) Handles m_Group.Click
        Dim oo() As GraphicsObject = GetAllObjects()
        ' Nothing happens when the first selected object is a layer.
        If oo Is Nothing OrElse TypeOf oo(0) Is LayerObject Then Return
        ' The new layer is always added to the root composition, even when the selected objects
        ' sit inside a layer.
        Dim root As GraphicsComposition = DirectCast(oo(0).OwnerComposition.GetRootComposition(), GraphicsComposition)
        Dim l As LayerObject = root.AddLayer()
        l.Name = root.CreateUniqueName("Group")
        For Each o As GraphicsObject In oo
            ' Each object is unselected in its current editor before it leaves that composition.
            ' It is appended at the end of the new layer, so selection order is kept.
            DirectCast(o.OwnerComposition, GraphicsCompositionRenderBase).Editor.UnselectObject(o)
            DirectCast(o.OwnerComposition, GraphicsCompositionRenderBase).MoveTo(o, l.Composition, l.Composition.Count)
        Next
        ' A checkpoint is taken on the root undo after every move is done.
        root.Undo.Checkpoint()
        Refresh()
    End Sub

    ''' <summary>
    ''' Redraws the preview and tells the objects manager, when one is set, that objects changed.
    ''' </summary>
    Private Sub Refresh()
        m_Preview.Invalidate()
        If m_ObjectManager IsNot Nothing Then m_ObjectManager.OnObjectsEdited()
    End Sub

End Class
