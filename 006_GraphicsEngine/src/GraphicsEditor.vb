' Provides the interactive editor for one composition: selection, clipboard copy and paste of
' objects or property values, keyboard commands, and mouse-driven moving, snapping and
' drag-to-create, with each change recorded in the root composition's undo history. Selection
' lives in a pool of GraphicsEditorItem, where an item holding a non-null EditingObject counts as
' selected and an empty one is reused by the next selection. A gesture runs MouseDown, then
' MouseMove, then MouseUp: MouseDown opens an undo step ("Move" or "Create"), MouseMove changes
' the objects listed in that pending step, and MouseUp commits or cancels it. Render also wakes
' one thread blocked in WaitForRender.
Option Strict On

Public Class GraphicsEditor
    Inherits GraphicsEditorBase

    ''' <summary>
    ''' Shared by every editor instance, so turning it off disables snapping everywhere; MouseMove
    ''' reads it before snapping a dragged selection.
    ''' </summary>
    Private Shared m_AlignLock As Boolean = True

    Public Shared Property AlignLock As Boolean
        Get
            Return m_AlignLock
        End Get
        Set(value As Boolean)
            m_AlignLock = value
        End Set
    End Property

    ''' <summary>
    ''' Pool of selection items that grows and never shrinks; the array is replaced as a whole,
    ''' never changed in place, which is why each method copies it to a local before looping.
    ''' </summary>
    Private m_Items As GraphicsEditorItem()
    Private m_Drag As GraphicsDrag = New GraphicsDrag
    ''' <summary>
    ''' Empty means select mode (see IsSelectMode); otherwise it is the type name that MouseDown
    ''' passes to GraphicsXML.CreateByName to build a new object.
    ''' </summary>
    Private m_CreateObject As String = ""
    ''' <summary>
    ''' Object being drawn by a create-mode drag; it lives from MouseDown until MouseUp commits or
    ''' removes it.
    ''' </summary>
    Private m_PendingObject As GraphicsObject
    Private m_PendingStart As GraphicsVector2
    ''' <summary>
    ''' Accumulates the drag deltas from MouseMove, while m_PendingStart stays fixed at the press
    ''' point.
    ''' </summary>
    Private m_PendingEnd As GraphicsVector2
    Private m_UI As GraphicsUserInterface
    ''' <summary>
    ''' Installed by WaitForRender and taken and signalled by the next Render.
    ''' </summary>
    Private m_WaitForRender As Threading.AutoResetEvent
    ''' <summary>
    ''' Object hit by the last select-mode press; if no drag follows, MouseUp uses it to narrow the
    ''' selection to it, then clears it.
    ''' </summary>
    Private m_ClickedObject As GraphicsObject
    ''' <summary>
    ''' Snap targets, computed once when a move drag begins and reused on every MouseMove of that
    ''' drag.
    ''' </summary>
    Private m_AlignmentDst As GraphicsVector2()

    Public Sub New(c As GraphicsCompositionRenderBase)
        MyBase.New(c)
        m_UI = c.Device.GetUserInterface
    End Sub

    ''' <summary>
    ''' Clears the selection, forgets the pending object reference and ends any drag; it does not
    ''' remove the pending object from the composition or touch the undo history.
    ''' </summary>
    Public Sub Clear()
        UnselectAll()
        m_PendingObject = Nothing
        m_Drag.End()
    End Sub

    ''' <summary>
    ''' Chooses a drawing scale from the root composition's height, e.g. 4320 or more gives 2.0 and
    ''' 2160 gives 1.0.
    ''' </summary>
    Public Function GetScale() As Single
        Select Case CType(m_Composition.GetRootComposition(), GraphicsComposition).Height
            Case Is >= 4320
                Return 2.0F
            Case Else
                Return 1.0F
        End Select
    End Function

    ''' <summary>
    ''' The undo history belongs to the root composition, so editors of nested compositions all
    ''' record into one shared history.
    ''' </summary>
    Protected Function GetUndo() As GraphicsEditorUndo
        Return CType(m_Composition.GetRootComposition(), GraphicsComposition).Undo
    End Function

    Public Sub Invalidate()
        m_Composition.OnInvalidated(InvalidatedType.Render)
    End Sub

    ''' <summary>
    ''' Already selected objects are ignored; otherwise the object is put into a free pool item,
    ''' which may grow the pool.
    ''' </summary>
    Public Sub SelectObject(obj As GraphicsObject)
        If IsSelected(obj) Then Return
        Dim fre = GetFreeEditor()
        fre.EditingObject = obj
        Invalidate()

        Dim o As LayerObject = CType(m_Composition.GetOwner, LayerObject)
    End Sub

    ''' <summary>
    ''' The item is only emptied and kept in the pool for reuse; an object that is not selected just
    ''' causes a redraw.
    ''' </summary>
    Public Sub UnselectObject(o As GraphicsObject)
        Dim e = GetEditorByObject(o)
        If e IsNot Nothing Then
            e.EditingObject = Nothing
        End If
        Invalidate()
    End Sub

    ' CUT
    Public Sub Cut()
        ' Delete can refuse (all layers selected) or be declined at the confirmation prompt, and
        ' then the objects stay in place but are still on the clipboard.
        Copy()
        Delete()
    End Sub

    ' COPY
    Public Sub Copy()
        ' Serialize objects to clipboard
        Using clip As New GraphicsClipboard
            ' Each selected object becomes one clipboard item holding its full XML as a string, in
            ' the order GetSelectedObjects returns them.
            clip.Type = GraphicsClipboardType.Objects
            Dim doc As New Xml.XmlDocument

            Dim sel = GetSelectedObjects()
            For Each o In sel
                Dim node = o.ToXML(doc, GraphicsXMLFlags.IncludeAll)
                Dim item As New GraphicsClipboardItem
                item.Value = node.OuterXml
                clip.Items.Add(item)
            Next
            clip.ToClipboard(m_UI)
        End Using

    End Sub

    ' COPY PROPERTIES
    Public Sub CopyProperties(properties As String())
        ' Puts the first selected object's full XML in item 0 and each requested property name in
        ' the items after it, the layout that the Properties branch of Paste reads back; with
        ' nothing selected the clipboard is left untouched.
        Using clip As New GraphicsClipboard
            clip.Type = GraphicsClipboardType.Properties
            Dim doc As New Xml.XmlDocument

            Dim sel = GetSelectedObjects()
            If sel.Length > 0 Then
                Dim node = sel(0).ToXML(doc, GraphicsXMLFlags.IncludeAll)
                Dim item As New GraphicsClipboardItem
                item.Value = node.OuterXml
                clip.Items.Add(item)

                For Each p In properties
                    item = New GraphicsClipboardItem
                    item.Value = p
                    clip.Items.Add(item)
                Next
                clip.ToClipboard(m_UI)
            End If
        End Using
    End Sub

    ' PASTE
    Public Sub Paste()
        Using clip = GraphicsClipboard.FromClipboard(m_UI)
            If clip.Type = GraphicsClipboardType.Objects Then
                ' OBJECTS
                If clip.Items.Count > 0 Then
                    Dim newObjs As New List(Of GraphicsObject)
                    Dim undo = GetUndo()

                    ' All pasted objects go into a single "Paste" undo step, so one undo removes
                    ' the whole paste.
                    undo.Begin("Paste")
                    For i = 0 To clip.Items.Count - 1
                        Dim item = CType(clip.Items(i), GraphicsClipboardItem)
                        Dim doc = New Xml.XmlDocument
                        ' With no resolver the XML parser does not fetch external resources
                        ' referenced by the clipboard text.
                        doc.XmlResolver = Nothing
                        doc.LoadXml(item.Value)
                        Dim n = doc.DocumentElement

                        ' Check layers rule
                        Dim colTo = m_Composition
                        Dim rootTo = CType(colTo.GetRootComposition, GraphicsCompositionRenderBase)
                        ' A layer is recognised by comparing the element name with the XML type
                        ' name registered for LayerObject.
                        Dim isLayer = (n.Name = GraphicsXMLAttribute.GetAttribute(GetType(LayerObject)).TypeName)
                        ' Layers can only be added at root level, so when this editor belongs to a
                        ' nested composition the open step is committed and the paste is handed to
                        ' the root editor, which reads the clipboard again from the first item.
                        If (isLayer AndAlso rootTo IsNot colTo) Then
                            ' Pasting layers inside layers is not allowed.
                            undo.Commit(False)
                            rootTo.Editor.Paste()
                            Return
                        End If

                        ' Paste object
                        Dim obj As GraphicsObject = CType(GraphicsXML.CreateByName(n.Name, colTo), GraphicsObject)
                        If obj IsNot Nothing Then
                            obj.FromXML(n, Nothing, Nothing)
                            colTo.Add(obj, True)
                            newObjs.Add(obj)
                            undo.Add(obj, GraphicsEditorChangeType.AddObject)
                        End If
                    Next
                    undo.Commit(False)

                    ' Select pasted objects
                    If newObjs.Count > 0 Then
                        ' After a paste the selection is exactly the pasted objects.
                        UnselectAll()
                        For Each o In newObjs
                            SelectObject(o)
                        Next
                        m_UI.OnObjectsChanged()
                    End If
                End If
            ElseIf clip.Type = GraphicsClipboardType.Properties Then
                ' PROPERTIES
                If clip.Items.Count > 0 Then
                    ' Find properties to copy
                    Dim clipItem0 As GraphicsClipboardItem = CType(clip.Items(0), GraphicsClipboardItem)
                    Dim doc = New Xml.XmlDocument
                    doc.XmlResolver = Nothing
                    doc.LoadXml(clipItem0.Value)
                    ' A temporary object is rebuilt from item 0 only to serve as the source of
                    ' property values; it is never added to the composition.
                    Dim fakeNode = doc.DocumentElement
                    Dim fakeComposition As GraphicsCompositionRenderBase = m_Composition
                    Dim fakeObject As GraphicsObject = CType(GraphicsXML.CreateByName(fakeNode.Name, fakeComposition), GraphicsObject)
                    If fakeObject IsNot Nothing Then
                        fakeObject.FromXML(fakeNode, Nothing, Nothing)

                        ' Paste properties to selected objects
                        Dim sel = GetSelectedObjects()
                        If sel.Length > 0 Then
                            For Each o In sel
                                ' Each target object gets its own "Paste Properties" undo record,
                                ' which the monitor closes when the Using block ends.
                                Using New GraphicsEditorUndoMonitor(GetUndo, "Paste Properties", o, True)
                                    For i = 1 To clip.Items.Count - 1
                                        Dim clipItem As GraphicsClipboardItem = CType(clip.Items(i), GraphicsClipboardItem)
                                        ' The name "Animations" is reserved: instead of one
                                        ' property, the source object's animation data is imported
                                        ' from its XML.
                                        If clipItem.Value = "Animations" Then
                                            ' Animations
                                            o.ImportAnimationsXML(fakeNode)
                                        Else
                                            ' Property value
                                            Dim fakeProperty = fakeObject.GetProperty(clipItem.Value)
                                            If fakeProperty IsNot Nothing Then
                                                Dim objProperty = o.GetProperty(clipItem.Value)
                                                If objProperty IsNot Nothing Then
                                                    ' Cloneable values are cloned so that the targets do
                                                    ' not share one mutable instance with each other or
                                                    ' with the temporary source object; other values are
                                                    ' assigned as they are.
                                                    If TypeOf fakeProperty.Value Is ICloneable Then
                                                        Dim fc = CType(fakeProperty.Value, ICloneable)
                                                        objProperty.Value = fc.Clone()
                                                    Else
                                                        objProperty.Value = fakeProperty.Value
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End Using
                            Next
                            m_UI.OnObjectsChanged()
                        End If
                    End If

                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Setting a type name switches to create mode and clears the selection; setting an empty
    ''' string returns to select mode and leaves the selection alone.
    ''' </summary>
    Public Property CreateObject() As String
        Get
            Return m_CreateObject
        End Get
        Set(value As String)
            m_CreateObject = value
            If Not String.IsNullOrEmpty(m_CreateObject) Then
                UnselectAll()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Empties every item except the one editing excludeObject; with no argument all items are
    ''' emptied. Items stay in the pool.
    ''' </summary>
    Public Sub UnselectAll(Optional excludeObject As GraphicsObject = Nothing)
        Dim v = m_Items
        If v Is Nothing OrElse v.Length = 0 Then Exit Sub
        For Each fre In v
            If fre.EditingObject IsNot excludeObject Or excludeObject Is Nothing Then
                fre.EditingObject = Nothing
            End If
        Next

        Dim o As LayerObject = CType(m_Composition.GetOwner, LayerObject)
        Invalidate()
    End Sub

    Private Function IsSelectMode() As Boolean
        If String.IsNullOrEmpty(m_CreateObject) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' If a selected object is in text-editing mode and accepts input, the key goes to the first
    ''' such object and False is returned. Otherwise Ctrl+letter control codes are handled (Ctrl+C
    ''' gives code 3, Ctrl+Z gives 26), and True is returned for every key that was not forwarded,
    ''' matched or not.
    ''' </summary>
    Public Function KeyPress(key As Char) As Boolean
        Dim selected = GetSelectedItems()
        If selected IsNot Nothing Then
            ' Send to editing object
            For Each item In selected
                If item.EditingObject.Editing AndAlso item.EditingObject.InputSupport Then
                    item.EditingObject.KeyPress(key)
                    Return False
                End If
            Next
        End If

        Select Case AscW(key)
            Case 3 ' Ctrl+C
                Copy()
            Case 22 ' Ctrl+V
                Paste()
            Case 24 ' Ctrl+X
                Cut()
            Case 26 ' Ctrl+Z
                GetUndo().Undo()
            Case 25 ' Ctrl+Y
                GetUndo().Redo()
            Case 23
        End Select
        Return True
    End Function

    ''' <summary>
    ''' With nothing selected the call does nothing at all, Delete included. An object in editing
    ''' mode takes the command first; otherwise arrows nudge and Delete removes.
    ''' </summary>
    Public Sub CommandPress(a As GraphicsCommandKey)
        Dim sel = GetSelectedItems()
        If sel Is Nothing OrElse sel.Length = 0 Then Exit Sub

        ' Find editing item and send command to it
        For Each item In sel
            If item.EditingObject.Editing AndAlso item.EditingObject.InputSupport Then
                item.EditingObject.CommandPress(a)
                Return
            End If
        Next

        ' Process editor command
        Select Case a
            Case GraphicsCommandKey.Up, GraphicsCommandKey.Down, GraphicsCommandKey.Left, GraphicsCommandKey.Right
                ' All selected objects move in one "Nudge" step, and each old Location is recorded
                ' before it changes so undo restores it.
                Dim undo = GetUndo()
                undo.Begin("Nudge")
                For Each item In sel
                    Dim lp = item.EditingObject.GetProperty("Location")
                    Dim lv = CType(lp.StaticValue, GraphicsVector)
                    undo.Add(item.EditingObject, "Location", lv)
                    ' Each press moves by one unit, e.g. Up turns (10, 20) into (10, 19) and Right
                    ' turns it into (11, 20).
                    Select Case a
                        Case GraphicsCommandKey.Up
                            lv.Y -= 1
                        Case GraphicsCommandKey.Down
                            lv.Y += 1
                        Case GraphicsCommandKey.Left
                            lv.X -= 1
                        Case GraphicsCommandKey.Right
                            lv.X += 1
                    End Select
                    lp.Value = lv
                Next
                undo.Commit(False)
            Case GraphicsCommandKey.Delete
                Delete()
        End Select

    End Sub

    ''' <summary>
    ''' Toggles edit mode on each selected object that supports input, passing the clicked point to
    ''' BeginEdit.
    ''' </summary>
    Public Sub DoubleClick(v As GraphicsVector2)
        Dim sel = GetSelectedItems()
        If sel Is Nothing Then Exit Sub
        For Each i In sel
            If i.EditingObject.InputSupport Then
                If Not i.EditingObject.Editing Then
                    i.EditingObject.BeginEdit(v)
                Else
                    i.EditingObject.EndEdit()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Items are sorted by ascending ZIndex, so sel(0) is the lowest selected object and decides
    ''' whether this is a layer deletion.
    ''' </summary>
    Public Sub Delete()
        Dim sel = GetSelectedItemsSorted()
        If sel Is Nothing OrElse sel.Length = 0 Then Exit Sub

        ' Layers control
        Dim coll = TryCast(m_Composition, GraphicsComposition)
        Dim firstObj = TryCast(sel(0).EditingObject, LayerObject)
        If coll IsNot Nothing AndAlso firstObj IsNot Nothing Then

            ' Delete layers
            If sel.Length >= coll.LayerCount Then
                ' All layers deleted
                m_UI.OnShowError("Document must have at least 1 Layer", "RemoveLayer")
                Return
            Else
                If Not m_UI.OnShowConfirmation("Delete " & sel.Length & " layer(s)?") Then
                    Return
                End If
            End If
        End If

        ' Create undo record
        Dim undo = GetUndo()
        undo.Begin("Delete")
        ' Removals are recorded in reverse sorted order, highest ZIndex first, all in one "Delete"
        ' step.
        For i = sel.Length - 1 To 0 Step -1
            undo.Add(sel(i).EditingObject, GraphicsEditorChangeType.RemoveObject)
        Next
        undo.Commit(False)

        ' Begin/End bracket the removals as one batch for the UI, and Finally ensures End is
        ' called even if a removal throws.
        m_UI.BeginObjectsUpdating()
        Try
            For Each s In sel
                Dim o As GraphicsObject = s.EditingObject
                If o IsNot Nothing Then
                    ' Unselecting first frees the item so it no longer refers to a removed object.
                    UnselectObject(o)
                    m_Composition.Remove(o, False, False)
                End If
            Next
        Finally
            m_UI.EndObjectsUpdating()
        End Try

    End Sub

    Public Function IsSelected(obj As GraphicsObject) As Boolean
        Dim d = m_Items
        If d IsNot Nothing Then
            For Each item In d
                If obj Is item.EditingObject Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when the point hits the label or notch of any selected item.
    ''' </summary>
    Public Function LabelNotchHitTest(v As GraphicsVector2) As Boolean
        Dim sel = GetSelectedItems()
        If sel IsNot Nothing Then
            For Each item In sel
                If item.LabelHitTest(v) Or item.NotchHitTest(v) Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' With no modifier, clicking an unselected object starts a new selection, while clicking an
    ''' already selected one keeps the group so it can be dragged. With Shift or Ctrl the object is
    ''' toggled. The object is remembered so MouseUp can narrow the selection if no drag follows.
    ''' </summary>
    Public Sub ObjectClick(ob As GraphicsObject, shiftKey As Boolean, ctrlKey As Boolean)
        If Not shiftKey And Not ctrlKey And Not IsSelected(ob) Then
            ' New Selection
            UnselectAll()
        End If

        If ctrlKey Or shiftKey Then
            If IsSelected(ob) Then
                UnselectObject(ob)
            Else
                SelectObject(ob)
            End If
        Else
            SelectObject(ob)
        End If

        m_ClickedObject = ob
    End Sub

    ''' <summary>
    ''' Narrows the selection to ob alone, only if ob is still selected.
    ''' </summary>
    Public Sub ObjectClickUp(ob As GraphicsObject)
        If Not IsSelected(ob) Then Exit Sub
        UnselectAll(ob)
    End Sub

    ''' <summary>
    ''' GetSelectedItems always returns an array, possibly empty, so in select mode this block runs
    ''' on every press. Items get the press first (a True return ends handling); then a label hit
    ''' picks that item's object, and otherwise the composition's hit test picks one.
    ''' </summary>
    Public Function MouseDown(v As GraphicsVector2, shiftKey As Boolean, ctrlKey As Boolean) As Boolean
        If IsSelectMode() Then
            ' SELECT MODE
            Dim sel = GetSelectedItems()

            If sel IsNot Nothing Then
                Dim ob As GraphicsObject = Nothing
                For Each r In sel
                    If r.MouseDown(v) Then Return True
                    If r.LabelHitTest(v) Then
                        ob = r.EditingObject
                        Exit For
                    End If
                Next

                If ob Is Nothing Then
                    ob = m_Composition.HitTest(v)
                End If

                If ob IsNot Nothing Then
                    ObjectClick(ob, shiftKey, ctrlKey)

                    ' Begin dragging
                    sel = GetSelectedItems()
                    If sel IsNot Nothing AndAlso sel.Length > 0 Then
                        If Not m_Drag.Dragging Then
                            ' A drag begins only if none is active; the "Move" step records each
                            ' selected Location, and its object list is the set that MouseMove
                            ' moves and that is left out of the snap targets.
                            m_Drag.Begin(v, True)

                            Dim undo = GetUndo()
                            undo.Begin("Move")
                            For Each item As GraphicsEditorItem In sel
                                undo.Add(item.EditingObject, "Location")
                            Next

                            ' Calculate snap points
                            m_AlignmentDst = CreateAlignmentDstPoints(undo.Pending.Objects)

                            ' Prevent UnselectAll on mouse up
                            Return True
                        End If
                    End If

                Else
                    ' A press on empty space with a modifier keeps the selection; without one it
                    ' clears it, and False is returned.
                    If shiftKey Or ctrlKey Then Return True
                    UnselectAll()
                End If
            End If
        Else
            ' CREATE MODE
            If Not m_Drag.Dragging Then
                ' Presses outside the composition are rejected, e.g. with width 1920 an X of 1920
                ' is already outside.
                If v.X < 0 Or v.Y < 0 Then Return False
                If v.X >= m_Composition.Width Or v.Y >= m_Composition.Height Then Return False

                ' Creation starts as a 1x1 object at the press point that keeps its own depth; it
                ' is added, made the only selection, and recorded in a "Create" step that stays
                ' open until MouseUp.
                m_Drag.Begin(v, False)
                m_PendingObject = CType(GraphicsXML.CreateByName(m_CreateObject, m_Composition), GraphicsObject)
                m_PendingStart = New GraphicsVector2(v.X, v.Y)
                m_PendingEnd = m_PendingStart
                m_PendingObject.Location = New GraphicsVector(v.X, v.Y, 0)
                m_PendingObject.Dimensions = New GraphicsVector(1, 1, m_PendingObject.Depth)
                m_PendingObject.Create()
                m_Composition.Add(m_PendingObject, False)
                UnselectAll()
                SelectObject(m_PendingObject)
                CreateObjectUndo(m_PendingObject)
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Begins the step without committing it; the caller must later commit it (CommitUndo) or
    ''' cancel it, as MouseUp does.
    ''' </summary>
    Private Sub CreateObjectUndo(o As GraphicsObject)
        Dim undo = GetUndo()
        undo.Begin("Create")
        undo.Add(o, GraphicsEditorChangeType.AddObject)
    End Sub

    ''' <summary>
    ''' Does nothing when the root composition has no undo history.
    ''' </summary>
    Private Sub CommitUndo()
        Dim undo = GetUndo()
        If undo Is Nothing Then Exit Sub
        undo.Commit(False)
    End Sub

    ''' <summary>
    ''' Adds the image, waits up to 10000 ms for its bitmap and, if it loaded with a non-empty
    ''' native size, sizes the object to match. Then the image becomes the only selection, create
    ''' mode is left, and a "Create" step is recorded and committed at once.
    ''' </summary>
    Public Sub AddImageObject(img As ImageObject)
        m_Composition.Add(img, False)

        ' Set image resolution once loaded
        Dim dsb As GraphicsBitmapSource = CType(img.Bitmap, GraphicsBitmapSource)
        If dsb.WaitForImage(10000) Then
            Dim ns = dsb.NativeSize
            If ns <> GraphicsSize.Empty Then
                img.Width = ns.Width
                img.Height = ns.Height
            End If
        End If

        m_Composition.Editor.Clear()
        m_Composition.Editor.SelectObject(img)
        m_Composition.Editor.ClearPendingObject()
        CreateObjectUndo(img)
        CommitUndo()
    End Sub

    ''' <summary>
    ''' The recorded old value is the inverse of the current Visible, which matches the previous
    ''' state when this runs after visibility has already been toggled.
    ''' </summary>
    Public Sub OnVisibilityChanged(o As GraphicsObject)
        Dim undo = GetUndo()
        undo.Begin("Visibility")
        undo.Add(o, "Visible", Not o.Visible)
        undo.Commit(False)
    End Sub

    ''' <summary>
    ''' Objects come back in pool order, which reflects slot reuse rather than the order of
    ''' selection.
    ''' </summary>
    Private Function GetSelectedObjects() As GraphicsObject()
        Dim result As New List(Of GraphicsObject)
        Dim items = m_Items
        If items IsNot Nothing Then
            For Each item In items
                Dim obj As GraphicsObject = item.EditingObject
                If obj IsNot Nothing Then
                    result.Add(obj)
                End If
            Next
        End If
        Return result.ToArray
    End Function

    Public ReadOnly Property SelectedCount As Integer
        Get
            Dim items = GetSelectedObjects()
            ' GetSelectedObjects always returns an array, so the count is its length.
            If items IsNot Nothing Then Return items.Length
            Return 0
        End Get
    End Property

    Private Function GetSelectedItems() As GraphicsEditorItem()
        Dim r As New List(Of GraphicsEditorItem)
        Dim items = m_Items
        If items IsNot Nothing Then
            For Each item In items
                If item.EditingObject IsNot Nothing Then
                    r.Add(item)
                End If
            Next
        End If
        Return r.ToArray
    End Function

    ''' <summary>
    ''' Sorts items by ascending ZIndex; an item with no object compares equal to anything.
    ''' </summary>
    Private Class ZIndexComparer
        Implements IComparer(Of GraphicsEditorItem)

        Public Function Compare(x As GraphicsEditorItem, y As GraphicsEditorItem) As Integer Implements IComparer(Of GraphicsEditorItem).Compare
            If x.EditingObject Is Nothing Or y.EditingObject Is Nothing Then Return 0
            If x.EditingObject.ZIndex > y.EditingObject.ZIndex Then
                Return 1
            ElseIf x.EditingObject.ZIndex < y.EditingObject.ZIndex Then
                Return -1
            Else
                Return 0
            End If
        End Function
    End Class

    Private Function GetSelectedItemsSorted() As GraphicsEditorItem()
        Dim items As GraphicsEditorItem() = GetSelectedItems()
        Dim sel As New List(Of GraphicsEditorItem)
        sel.AddRange(items)
        sel.Sort(New ZIndexComparer)
        Return sel.ToArray
    End Function

    Public ReadOnly Property SelectedObjects As GraphicsObject()
        Get
            Return GetSelectedObjects()
        End Get
    End Property

    ''' <summary>
    ''' In select mode the selected items get the move first (a True return ends handling);
    ''' otherwise an active drag moves the objects recorded in the pending undo step.
    ''' </summary>
    Public Function MouseMove(v As GraphicsVector2, shiftKey As Boolean) As Boolean
        If IsSelectMode() Then
            ' SELECT MODE
            Dim sel = GetSelectedItems()
            For Each item In sel
                If item.MouseMove(v, shiftKey) Then Return True
            Next

            If m_Drag.Dragging Then
                ' dr is the movement since the previous move event, so each event shifts the
                ' objects by that delta and only a non-zero delta does anything.
                Dim dr = m_Drag.Move(v)

                If dr <> GraphicsVector2.Zero Then
                    Dim undo = GetUndo()
                    Dim cs = undo.Pending
                    ' Without a pending step there are no objects to move, so False is returned.
                    If cs Is Nothing Then Return False

                    Dim obs = cs.Objects
                    If obs IsNot Nothing AndAlso obs.Length > 0 Then
                        For Each o In obs
                            Dim dp = o.Location
                            dp.X += dr.X
                            dp.Y += dr.Y
                            o.SetEditLocation(dp)
                            m_UI.OnObjectsEdited()
                        Next

                        ' Snapping runs after all objects have moved, using the targets computed
                        ' at drag start, and only when the shared AlignLock is on.
                        If m_AlignmentDst IsNot Nothing AndAlso m_AlignLock Then
                            ConfigureAlignment(obs, m_AlignmentDst, GraphicsAlignmentMode.Location)
                        End If
                        Return True
                    End If
                End If
            End If

        Else
            ' CREATE MODE
            If m_Drag.Dragging Then
                Dim dp = m_Drag.Move(v)
                If dp <> GraphicsVector2.Zero AndAlso m_PendingObject IsNot Nothing Then
                    ' The end corner accumulates deltas and the rectangle is rebuilt from the
                    ' fixed start each time, so the object follows the pointer, never narrower or
                    ' shorter than 1.
                    m_PendingEnd.X += dp.X
                    m_PendingEnd.Y += dp.Y
                    Dim r As GraphicsRectangleF = GraphicsRectangleF.FromPoints(m_PendingStart, m_PendingEnd)
                    If r.Width < 1 Then r.Width = 1
                    If r.Height < 1 Then r.Height = 1

                    ' Shift makes a square from the longer side, e.g. a 30x10 drag becomes 30x30.
                    If shiftKey Then
                        If r.Width > r.Height Then
                            r.Height = r.Width
                        Else
                            r.Width = r.Height
                        End If
                    End If

                    m_PendingObject.Location = New GraphicsVector(r.X, r.Y, 0)
                    m_PendingObject.Dimensions = New GraphicsVector(r.Width, r.Height, m_PendingObject.Depth)
                    m_UI.OnObjectsEdited()
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Takes the combined extent of the moving objects with its center added; Location mode tests
    ''' every point, while each resize mode tests only the corner or edge points that its handle
    ''' moves, picked by index.
    ''' </summary>
    Private Function GetAlignmentPoints(so As GraphicsObject(), m As GraphicsAlignmentMode) As GraphicsVector2()
        Dim extPts As GraphicsVector2() = GraphicsObject.GetExtent(so, False).GetPointsWithCenter

        Select Case m
            Case GraphicsAlignmentMode.Location
                Return extPts

            Case GraphicsAlignmentMode.TopLeftSize
                Return {extPts(0)}

            Case GraphicsAlignmentMode.TopRightSize
                Return {extPts(1)}

            Case GraphicsAlignmentMode.BottomRightSize
                Return {extPts(2)}

            Case GraphicsAlignmentMode.BottomLeftSize
                Return {extPts(3)}

            Case GraphicsAlignmentMode.TopSize
                Return {extPts(0), extPts(1)}

            Case GraphicsAlignmentMode.RightSize
                Return {extPts(1), extPts(2)}

            Case GraphicsAlignmentMode.BottomSize
                Return {extPts(2), extPts(3)}

            Case GraphicsAlignmentMode.LeftSize
                Return {extPts(0), extPts(3)}
            Case Else
                Return extPts
        End Select
    End Function

    ''' <summary>
    ''' Snap targets are the bounds of every object in the root composition that is not moving,
    ''' taken relative to so(0), plus the root's center, e.g. (960, 540) for a 1920x1080 root.
    ''' </summary>
    Public Function CreateAlignmentDstPoints(so As GraphicsObject()) As GraphicsVector2()
        If so Is Nothing Then Return Nothing

        Dim root As GraphicsComposition = CType(m_Composition.GetRootComposition, GraphicsComposition)
        Dim allObjects As GraphicsObject() = root.GetAllObjects()

        ' Return bounds of other objects
        Dim snapObjects As New List(Of GraphicsObject)
        snapObjects.AddRange(so)
        Dim result As New List(Of GraphicsVector2)
        For Each o In allObjects
            If Not snapObjects.Contains(o) Then
                result.AddRange(o.GetRelativeBounds(so(0)).GetPoints)
            End If
        Next

        ' Add center
        Dim cx As Single = CSng(root.Width / 2.0R)
        Dim cy As Single = CSng(root.Height / 2.0R)
        result.Add(New GraphicsVector2(cx, cy))

        Return result.ToArray()
    End Function

    ''' <summary>
    ''' X and Y are matched separately: a source and target pair within 5 units on an axis is a
    ''' candidate, and the one with the smaller Adjustment on that axis wins. For example, source X
    ''' 98 against target X 100 qualifies (difference 2), against 106 it does not (difference 6).
    ''' Each moving object's item then gets both sets if either axis matched, or alignment switched
    ''' off.
    ''' </summary>
    Public Sub ConfigureAlignment(so As GraphicsObject(), dst As GraphicsVector2(), m As GraphicsAlignmentMode)
        If so Is Nothing Then Exit Sub
        If dst Is Nothing Then Exit Sub

        Dim src = GetAlignmentPoints(so, m)
        Dim minX As GraphicsAlignSet = Nothing
        Dim minY As GraphicsAlignSet = Nothing

        For Each d In dst
            For j = 0 To src.Length - 1
                Dim s As GraphicsVector2 = src(j)
                Dim dx = Math.Abs(s.X - d.X)
                Dim dy = Math.Abs(s.Y - d.Y)
                If dx < 5 Then
                    Dim test As New GraphicsAlignSet(s, d)
                    If minX = GraphicsAlignSet.Zero Or test.Adjustment.X < minX.Adjustment.X Then
                        minX = test
                    End If
                End If
                If dy < 5 Then
                    Dim test As New GraphicsAlignSet(s, d)
                    If minY = GraphicsAlignSet.Zero Or test.Adjustment.Y < minY.Adjustment.Y Then
                        minY = test
                    End If
                End If
            Next
        Next

        For Each o In so
            Dim oe As GraphicsEditorItem = GetEditorByObject(o)
            If minX <> GraphicsAlignSet.Zero Or minY <> GraphicsAlignSet.Zero Then
                oe.ConfigureAlignment(True, m, minX, minY)
            Else
                oe.ConfigureAlignment(False, m, Nothing, Nothing)
            End If
        Next
    End Sub

    Public Sub MouseUp(shiftKey As Boolean, ctrlKey As Boolean)
        ' End reports whether a drag was active, and the drag ends here even if an item then
        ' handles the release.
        Dim dragEnded As Boolean = m_Drag.End
        Dim sel = GetSelectedItems()
        For Each item In sel
            If item.MouseUp() Then Exit Sub
        Next

        ' Outcomes are exclusive: a pending creation is removed or kept, a move drag is committed,
        ' or a plain click narrows the selection to the clicked object.
        If m_PendingObject IsNot Nothing Then
            ' A click with no drag leaves the pending object at its starting 1x1 size. It is
            ' removed, and the "Create" undo step begun in MouseDown is dropped.
            If m_PendingObject.Dimensions = GraphicsVector.Zero Or m_PendingObject.Dimensions = New GraphicsVector(1, 1, 0) Then
                ' Delete empty objects
                GetUndo().Cancel()
                m_Composition.Remove(m_PendingObject, False, True)
            Else
                ' A kept creation leaves create mode and commits the "Create" step begun in
                ' MouseDown.
                CreateObject = ""
                CommitUndo()
            End If
            m_PendingObject = Nothing
        ElseIf dragEnded Then
            ' Commits the "Move" step opened in MouseDown, so the whole drag undoes as one move.
            GetUndo.Commit(False)
        ElseIf m_ClickedObject IsNot Nothing Then
            If Not shiftKey And Not ctrlKey Then
                ObjectClickUp(m_ClickedObject)
            End If
        End If

        m_ClickedObject = Nothing
    End Sub

    ''' <summary>
    ''' Goes through the CreateObject setter with an empty value, so it leaves create mode without
    ''' changing the selection.
    ''' </summary>
    Public Sub ClearPendingObject()
        CreateObject = ""
    End Sub

    Private Function GetEditorByObject(obj As GraphicsObject) As GraphicsEditorItem
        Dim d = m_Items
        If d IsNot Nothing Then
            For Each item In d
                If obj Is item.EditingObject Then Return item
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reuses the first empty item; if there is none, a new item is created, registered with
    ''' AddDisp and appended by building a new array.
    ''' </summary>
    Private Function GetFreeEditor() As GraphicsEditorItem
        Dim d = m_Items
        If d IsNot Nothing Then
            For Each item In d
                If item.EditingObject Is Nothing Then Return item
            Next
        End If

        ' Add new item
        Dim item2 As New GraphicsEditorItem(m_Composition, Me, GetUndo, m_UI)
        AddDisp(item2)

        Dim sel As New List(Of GraphicsEditorItem)
        If d IsNot Nothing Then
            sel.AddRange(d)
        End If
        sel.Add(item2)

        m_Items = sel.ToArray
        Return item2
    End Function

    ''' <summary>
    ''' Every item composes, including empty ones, in pool order.
    ''' </summary>
    Public Overrides Sub Compose(ctx As GraphicsContext)
        Dim r = m_Items
        If r Is Nothing Then Exit Sub
        For Each item In r
            item.Compose(ctx)
        Next
    End Sub

    Public Overrides Sub Render(ctx As GraphicsContext)
        Dim r = m_Items
        If r IsNot Nothing Then
            For Each item In r
                item.Render(ctx)
            Next
        End If

        ' Signals a waiter once all items have rendered, clearing the event so it fires only
        ' once.
        Dim w = Threading.Interlocked.Exchange(m_WaitForRender, Nothing)
        If w IsNot Nothing Then
            w.Set()
        End If
    End Sub

    ''' <summary>
    ''' Installs a fresh event and blocks until the next Render signals it; False means the timeout
    ''' ran out first. Only the most recently installed event is signalled.
    ''' </summary>
    Public Function WaitForRender(timeoutMs As Integer) As Boolean
        Dim ev As New Threading.AutoResetEvent(False)
        m_WaitForRender = ev
        Return ev.WaitOne(timeoutMs)
    End Function
End Class
