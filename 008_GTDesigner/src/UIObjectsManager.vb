Imports GraphicsEngine
Imports C1.Win.C1Ribbon

''' <summary>
''' Joins the preview, the layers list and the edit commands to the editor of the selected layer:
''' mouse and keys go to the editor, the selection is reported through SelectedObjectsChanged and
''' a finished mouse edit through SelectedObjectsEdited.
''' </summary>
Public Class UIObjectsManager
    Inherits UIManagerBase

    Private m_Factory As GraphicsFactory
    Private m_Instance As GraphicsInstance
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its mouse and key events; the list
    ''' and the two buttons are wired the same way.
    ''' </summary>
    Private WithEvents m_Preview As UIRenderTarget
    Private WithEvents m_List As UIObjectList
    Private WithEvents m_Add As GraphicsUI.UIButton
    Private WithEvents m_Delete As GraphicsUI.UIButton
    Private m_Ribbon As C1Ribbon
    Private m_Position As RibbonLabel
    ''' <summary>
    ''' Each command array holds the small button at index 0 and the big one at index 1; both get
    ''' the same handler and are enabled together.
    ''' </summary>
    Private m_Undo() As RibbonSplitButton
    Private m_Redo() As RibbonSplitButton
    Private m_Cut() As RibbonButton
    Private m_Copy() As RibbonButton
    Private m_Paste() As RibbonButton
    ''' <summary>
    ''' The selection last reported, starting as an empty array so UpdateSelection can compare
    ''' against it before any editor exists.
    ''' </summary>
    Private m_Selected As GraphicsObject() = New GraphicsObject() {}
    ''' <summary>
    ''' True only after a left press reached an editor, so MouseUp finishes only edits that started
    ''' in the preview.
    ''' </summary>
    Private m_MouseDown As Boolean

    Public Event SelectedObjectsChanged(sender As Object, e As EventArgs)
    Public Event SelectedObjectsEdited(sender As Object, e As EventArgs)
    Public Event FunctionKeyPress(sender As Object, e As KeyEventArgs)

    Public Sub New(f As GraphicsFactory, preview As UIRenderTarget, list As UIObjectList, cmdAdd As GraphicsUI.UIButton, cmdDelete As GraphicsUI.UIButton, r As C1Ribbon, lblPosition As RibbonLabel, _
                   undoSmall As RibbonSplitButton, redoSmall As RibbonSplitButton, cutSmall As RibbonButton, copySmall As RibbonButton, pasteSmall As RibbonButton, _
                   undoBig As RibbonSplitButton, redoBig As RibbonSplitButton, cut As RibbonButton, copy As RibbonButton, paste As RibbonButton)
        m_Factory = f
        m_Preview = preview
        m_List = list
        m_Add = cmdAdd
        m_Delete = cmdDelete
        m_Ribbon = r
        m_Position = lblPosition
        m_Undo = New RibbonSplitButton() {undoSmall, undoBig}
        m_Redo = New RibbonSplitButton() {redoSmall, redoBig}
        m_Cut = New RibbonButton() {cutSmall, cut}
        m_Copy = New RibbonButton() {copySmall, copy}
        m_Paste = New RibbonButton() {pasteSmall, paste}
        ' Covers both indexes of the two-element arrays, giving the small and the big button the
        ' same action.
        For i As Integer = 0 To 1
            AddHandler m_Undo(i).Click, Sub() DoUndo()
            AddHandler m_Redo(i).Click, Sub() DoRedo()
            ' Cut, copy and paste go through Edit, which shows any error and then refreshes the
            ' selection and the preview.
            AddHandler m_Cut(i).Click, Sub() Edit(Sub(ed) ed.Cut())
            AddHandler m_Copy(i).Click, Sub() Edit(Sub(ed) ed.Copy())
            AddHandler m_Paste(i).Click, Sub() Edit(Sub(ed) ed.Paste())
        Next
    End Sub

    ''' <summary>
    ''' Most handlers return early while m_Instance is Nothing, so this must run first; the forced
    ''' update reports the new composition's selection even when it equals the old one, such as two
    ''' empty selections.
    ''' </summary>
    Public Sub SetInstance(i As GraphicsInstance)
        m_Instance = i
        m_List.Composition = i.Composition
        UpdateSelection(True)
    End Sub

    ''' <summary>
    ''' The editor comes from the first layer selected in the list, not from the instance; with no
    ''' layer selected this returns Nothing, which callers treat as no editor: edits are skipped and
    ''' the selection reads as empty.
    ''' </summary>
    Private Function GetEditor() As GraphicsEditor
        Dim l As LayerObject = m_List.GetFirstSelectedLayer()
        If l Is Nothing Then Return Nothing
        Return l.Composition.Editor
    End Function

    Public Function GetSelectedObjects() As GraphicsObject()
        Return m_Selected
    End Function

    ''' <summary>
    ''' The first object selected in the editor, else the row selected in the layers list.
    ''' </summary>
    Public Function GetFirstSelectedObject() As GraphicsObject
        ' An editor selection wins over the list, so a list row such as a layer is returned only
        ' when nothing is selected in the editor.
        If m_Selected.Length > 0 Then Return m_Selected(0)
        Return m_List.GetSelectedObject()
    End Function

    ''' <summary>
    ''' Reads the editor's selection and reports it when it differs from the last one.
    ''' </summary>
    Private Sub UpdateSelection(Optional force As Boolean = False)
        Dim ed As GraphicsEditor = GetEditor()
        ' No editor counts as an empty selection, so losing the selected layer clears m_Selected.
        Dim sel As GraphicsObject() = If(ed Is Nothing, New GraphicsObject() {}, ed.SelectedObjects)
        ' SequenceEqual compares element by element in order, so {a, b} after {b, a} counts as a
        ' change; force reports the selection even when nothing differs.
        If force OrElse Not sel.SequenceEqual(m_Selected) Then
            m_Selected = sel
            m_List.RefreshList()
            ' The list is rebuilt first and then moved to the first selected object, so the
            ' highlighted row follows the editor.
            If sel.Length > 0 Then m_List.SelectObject(sel(0))
            RaiseEvent SelectedObjectsChanged(Me, EventArgs.Empty)
        End If
        ' Undo and redo buttons are refreshed on every call, changed or not.
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Called by the other managers after they change the selected objects.
    ''' </summary>
    Public Sub OnObjectsEdited()
        ' Forced because the caller changed object properties while the set of selected objects
        ' may be the same.
        UpdateSelection(True)
        RaiseEvent SelectedObjectsEdited(Me, EventArgs.Empty)
        If m_Instance IsNot Nothing Then m_Instance.Invalidate()
    End Sub

    Private Sub UpdateButtons()
        If m_Instance Is Nothing Then Return
        ' Undo state comes from the instance's composition, while edits go through the selected
        ' layer's editor.
        Dim u As GraphicsEditorUndo = m_Instance.Composition.Undo
        For Each b As RibbonItem In m_Undo
            b.Enabled = u.CanUndo()
        Next
        For Each b As RibbonItem In m_Redo
            b.Enabled = u.CanRedo()
        Next
    End Sub

    ''' <summary>
    ''' Without a selected layer nothing happens; otherwise an exception is shown as an error, and
    ''' the forced selection update and repaint still follow, so the view shows whatever the action
    ''' left.
    ''' </summary>
    Private Sub Edit(a As Action(Of GraphicsEditor))
        Dim ed As GraphicsEditor = GetEditor()
        If ed Is Nothing Then Return
        Try
            a(ed)
        Catch ex As Exception
            UIHelper.ShowError(ex, "Edit")
        End Try
        UpdateSelection(True)
        m_Instance.Invalidate()
    End Sub

    Private Sub DoUndo()
        ' The CanUndo guard makes a click on an empty history a no-op.
        If m_Instance Is Nothing OrElse Not m_Instance.Composition.Undo.CanUndo() Then Return
        m_Instance.Composition.Undo.Undo()
        UpdateSelection(True)
        m_Instance.Invalidate()
    End Sub

    Private Sub DoRedo()
        If m_Instance Is Nothing OrElse Not m_Instance.Composition.Undo.CanRedo() Then Return
        m_Instance.Composition.Undo.Redo()
        UpdateSelection(True)
        m_Instance.Invalidate()
    End Sub

    ''' <summary>
    ''' Ctrl+Z and Ctrl+Y from the main window, and typed text while an object is being edited.
    ''' </summary>
    Public Sub KeyPress(c As Char)
        ' Each typed character is a separate Edit call, with its own selection update and repaint.
        Edit(Sub(ed) ed.KeyPress(c))
    End Sub

    ''' <summary>
    ''' Maps a point of the preview to the document: the frame is fitted 16:9 into the preview and
    ''' then zoomed by the instance's pan and zoom.
    ''' </summary>
    Public Function ToDocument(p As Point) As GraphicsVector2
        Dim sz As GraphicsSize = m_Instance.Size
        Dim cs As Size = m_Preview.ClientSize
        ' Width of the 16:9 frame fitted into the client area: a 1000x450 client gives Min(1000,
        ' 450 * 16 / 9 = 800) = 800.
        Dim w As Single = Math.Min(cs.Width, cs.Height * 16.0F / 9.0F)
        Dim pz As GraphicsVector = m_Instance.PanZoom
        ' Client pixels per document unit; with a 1920-wide document and Z = 1 this is 800 / 1920
        ' ≈ 0.4167.
        Dim scale As Single = w / sz.Width * pz.Z
        ' Offsets from the client centre are scaled back and added to the document centre and the
        ' pan: with no pan, (500, 225) maps to (960, Height / 2), and (900, 225) maps to 400 /
        ' 0.4167 + 960 = 1920, the right edge.
        Return New GraphicsVector2((p.X - cs.Width / 2.0F) / scale + sz.Width / 2.0F + pz.X, (p.Y - cs.Height / 2.0F) / scale + sz.Height / 2.0F + pz.Y)
    End Function

    Private Sub m_Preview_MouseDown(sender As Object, e As MouseEventArgs) Handles m_Preview.MouseDown
        ' Only the left button starts an edit, and only with an instance and a selected layer.
        If m_Instance Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
        Dim ed As GraphicsEditor = GetEditor()
        If ed Is Nothing Then Return
        m_MouseDown = True
        ed.MouseDown(ToDocument(e.Location), UIHelper.IsShiftKey(), UIHelper.IsCtrlKey())
        ' Not forced: SelectedObjectsChanged is raised here only if the press changed the
        ' selection.
        UpdateSelection()
        m_Instance.Invalidate()
    End Sub

    Private Sub m_Preview_MouseMove(sender As Object, e As MouseEventArgs) Handles m_Preview.MouseMove
        If m_Instance Is Nothing Then Return
        Dim v As GraphicsVector2 = ToDocument(e.Location)
        ' CInt rounds half to even, so 12.5 shows as 12 and 13.5 as 14; the label updates even
        ' when no layer is selected.
        m_Position.Text = CInt(v.X) & ", " & CInt(v.Y)
        Dim ed As GraphicsEditor = GetEditor()
        ' Repaints only when the editor's MouseMove returns True.
        If ed IsNot Nothing AndAlso ed.MouseMove(v, UIHelper.IsShiftKey()) Then m_Instance.Invalidate()
    End Sub

    Private Sub m_Preview_MouseUp(sender As Object, e As MouseEventArgs) Handles m_Preview.MouseUp
        If m_Instance Is Nothing OrElse Not m_MouseDown Then Return
        ' The flag is cleared before the editor lookup, so a press ends even if the layer
        ' selection changed during the drag.
        m_MouseDown = False
        Dim ed As GraphicsEditor = GetEditor()
        If ed Is Nothing Then Return
        ed.MouseUp(UIHelper.IsShiftKey(), UIHelper.IsCtrlKey())
        ' Every finished press is reported as an edit, even a click without movement.
        UpdateSelection(True)
        RaiseEvent SelectedObjectsEdited(Me, EventArgs.Empty)
        m_Instance.Invalidate()
    End Sub

    Private Sub m_Preview_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles m_Preview.MouseDoubleClick
        Dim ed As GraphicsEditor = GetEditor()
        If ed Is Nothing Then Return
        ed.DoubleClick(ToDocument(e.Location))
        m_Instance.Invalidate()
    End Sub

    Private Sub m_Preview_KeyDown(sender As Object, e As KeyEventArgs) Handles m_Preview.KeyDown
        Dim ed As GraphicsEditor = GetEditor()
        If ed Is Nothing Then Return
        ' Arrows and Delete become editor commands; any other key is passed on through
        ' FunctionKeyPress, left unhandled and not followed by a refresh.
        Select Case e.KeyCode
            Case Keys.Up : ed.CommandPress(GraphicsCommandKey.Up)
            Case Keys.Down : ed.CommandPress(GraphicsCommandKey.Down)
            Case Keys.Left : ed.CommandPress(GraphicsCommandKey.Left)
            Case Keys.Right : ed.CommandPress(GraphicsCommandKey.Right)
            Case Keys.Delete : ed.CommandPress(GraphicsCommandKey.Delete)
            Case Else
                RaiseEvent FunctionKeyPress(Me, e)
                Return
        End Select
        ' Marked handled so the preview does not process the key further, then reported as an
        ' edit.
        e.Handled = True
        UpdateSelection(True)
        RaiseEvent SelectedObjectsEdited(Me, EventArgs.Empty)
        m_Instance.Invalidate()
    End Sub

    Private Sub m_Preview_KeyPress(sender As Object, e As KeyPressEventArgs) Handles m_Preview.KeyPress
        KeyPress(e.KeyChar)
        ' Every character is marked handled, even when no layer is selected and Edit does nothing.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A row picked in the layers list selects that object in its layer's editor.
    ''' </summary>
    Private Sub m_List_SelectedObjectChanged(sender As Object, e As EventArgs) Handles m_List.SelectedObjectChanged
        Dim o As GraphicsObject = m_List.GetSelectedObject()
        Dim ed As GraphicsEditor = GetEditor()
        If ed IsNot Nothing Then
            ed.UnselectAll()
            ' All editor selection is cleared first; a layer row leaves it empty, and an object
            ' row selects only that object.
            If o IsNot Nothing AndAlso Not TypeOf o Is LayerObject Then ed.SelectObject(o)
        End If
        m_Selected = New GraphicsObject() {}
        UpdateSelection(True)
        If m_Instance IsNot Nothing Then m_Instance.Invalidate()
    End Sub

    Private Sub m_Add_Click(sender As Object, e As EventArgs) Handles m_Add.Click
        If m_Instance Is Nothing Then Return
        Dim l As LayerObject = m_Instance.Composition.AddLayer()
        ' CreateUniqueName gives the new layer a distinct name based on "Layer".
        l.Name = m_Instance.Composition.CreateUniqueName("Layer")
        AddUndo("Add Layer", l)
        m_List.RefreshList()
        ' Selecting the new layer in the list makes its editor the one GetEditor returns.
        m_List.SelectObject(l)
        UpdateSelection(True)
    End Sub

    ''' <summary>
    ''' Deletes the objects selected in the editor; with none, the selected layer.
    ''' </summary>
    Private Sub m_Delete_Click(sender As Object, e As EventArgs) Handles m_Delete.Click
        If m_Instance Is Nothing Then Return
        Dim ed As GraphicsEditor = GetEditor()
        If ed IsNot Nothing AndAlso ed.SelectedCount > 0 Then
            Edit(Sub(x) x.Delete())
        Else
            Dim l As LayerObject = TryCast(m_List.GetSelectedObject(), LayerObject)
            ' LayerCount > 1 keeps at least one layer in the composition; deleting the last one is
            ' ignored.
            If l IsNot Nothing AndAlso m_Instance.Composition.LayerCount > 1 Then
                m_Instance.Composition.RemoveLayer(l)
                ' The list is emptied after the removal and rebuilt by the forced UpdateSelection.
                m_List.Clear()
                UpdateSelection(True)
            End If
        End If
        m_Instance.Invalidate()
    End Sub

    ''' <summary>
    ''' Each menu item runs through Edit like the ribbon buttons; the menu is attached to the
    ''' preview only.
    ''' </summary>
    Public Overrides Sub SetupContextMenu(ctx As ContextMenuStrip)
        AddHandler ctx.Items.Add("Cut").Click, Sub() Edit(Sub(ed) ed.Cut())
        AddHandler ctx.Items.Add("Copy").Click, Sub() Edit(Sub(ed) ed.Copy())
        AddHandler ctx.Items.Add("Paste").Click, Sub() Edit(Sub(ed) ed.Paste())
        AddHandler ctx.Items.Add("Delete").Click, Sub() Edit(Sub(ed) ed.Delete())
        m_Preview.ContextMenuStrip = ctx
    End Sub

End Class
