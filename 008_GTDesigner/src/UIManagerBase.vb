' Base class for ribbon-tab managers that edit the current selection of graphics objects.
' SetObjects stores the selection and calls the overridable UpdateUI, and subclasses supply
' UpdateUI, SetColor and DisposeInternal. CreateColorPicker builds a palette, a recent-colors row,
' an alpha trackbar and a More Colors button; their handlers combine color and alpha through
' GetColorUI and pass the result to SetColor. The undo helpers reach the root composition's undo
' stack through the first selected object and record properties or whole objects between Begin and
' Commit. A nesting counter set by BeginUpdate and EndUpdate marks changes made by code, so the
' control handlers ignore them.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports GraphicsUI
Imports GTC = GraphicsEngine
Public Class UIManagerBase
    Implements IDisposable
    ''' <summary>
    ''' Upper end of the alpha trackbar: GetColorUI divides by it and SetColorUI multiplies by it,
    ''' so trackbar values 0..100 map to ColorF alpha 0..1.
    ''' </summary>
    Protected Const ALPHA_MAX As Integer = 100
    ''' <summary>
    ''' Text of the single placeholder button that ClearObjectMenu puts into object menus.
    ''' </summary>
    Protected Const NONE_VALUE As String = "None"

    Protected Const LINEHEIGHT_MAX As Integer = 200

    ''' <summary>
    ''' Depth of nested BeginUpdate calls; Updating stays True until the outermost EndUpdate brings
    ''' it back to zero.
    ''' </summary>
    Private m_UpdatingCount As Integer = 0
    ''' <summary>
    ''' Starts as an empty array, and SetObjects turns Nothing into an empty array, so the Length
    ''' checks in AddUndo and BeginUndo need no null test.
    ''' </summary>
    Protected m_Objects() As GraphicsEngine.GraphicsObject = New GraphicsEngine.GraphicsObject() {}
    Protected WithEvents m_ColorPicker As C1.Win.C1Ribbon.RibbonColorPickerItem
    Protected WithEvents m_ColorPickerAlpha As UITrackTextBar
    Protected WithEvents m_ColorPickerMore As C1.Win.C1Ribbon.RibbonButton
    Protected WithEvents m_ColorPickerRecent As C1.Win.C1Ribbon.RibbonColorPickerItem
    Protected m_ColorPickerAlphaHost As UITrackBarControlHost

    ''' <summary>
    ''' Groups switched together by SetGroups; while this is Nothing, SetGroups does nothing.
    ''' </summary>
    Protected m_Groups() As C1.Win.C1Ribbon.RibbonGroup
    ''' <summary>
    ''' Assigned when the More Colors dialog opens, so WithEvents routes its ColorApplied event to
    ''' m_ColorDialog_ColorApplied.
    ''' </summary>
    Private WithEvents m_ColorDialog As frmColorDialog

    ''' <summary>
    ''' Returns the text value that all objects share: the first value found, or "" as soon as a
    ''' later object's value differs. Objects without the property are skipped, and a Nothing array
    ''' gives "". Example: "Red","Red" gives "Red", and "Red","Blue" gives "".
    ''' </summary>
    Protected Function GetPropertyStringMulti(ByVal oo() As GTC.GraphicsObject, ByVal propertyName As String) As String
        Dim szVal As String = ""
        If oo Is Nothing = False Then
            For Each o As GTC.GraphicsObject In oo
                Dim p As GTC.GraphicsProperty = o.GetProperty(propertyName)
                If p Is Nothing = False Then
                    ' The empty string also means that no value has been seen yet, so an empty
                    ' value is replaced by the next object's value.
                    If szVal = "" Then
                        szVal = p.Value.ToString()
                    Else
                        If szVal <> p.Value.ToString() Then
                            Return ""
                        End If
                    End If
                End If
            Next
        End If
        Return szVal
    End Function

    Protected Sub SetGroups(ByVal enabled As Boolean)
        If m_Groups Is Nothing = False Then
            For Each group As C1.Win.C1Ribbon.RibbonGroup In m_Groups
                group.Enabled = enabled
            Next
        End If
    End Sub

    ''' <summary>
    ''' Hook for subclasses to add their own entries to a context menu; the base adds nothing.
    ''' </summary>
    Public Overridable Sub SetupContextMenu(ByVal ctx As ContextMenuStrip)
    End Sub

    ''' <summary>
    ''' The selection is stored before UpdateUI runs, so the subclass refreshes its controls from
    ''' the new objects.
    ''' </summary>
    Public Overridable Sub SetObjects(ByVal o() As GraphicsEngine.GraphicsObject)
        If o Is Nothing Then
            m_Objects = New GraphicsEngine.GraphicsObject() {}
        Else
            m_Objects = o
        End If

        Me.UpdateUI()
    End Sub

    ''' <summary>
    ''' Orders objects by ascending ZIndex; equal indexes compare as 0.
    ''' </summary>
    Private Class ZIndexComparer
        Implements System.Collections.Generic.IComparer(Of GraphicsEngine.GraphicsObject)

        Public Function Compare(ByVal x As GraphicsEngine.GraphicsObject, ByVal y As GraphicsEngine.GraphicsObject) As Integer Implements System.Collections.Generic.IComparer(Of GraphicsEngine.GraphicsObject).Compare
            If x.ZIndex > y.ZIndex Then
                Return 1
            ElseIf x.ZIndex < y.ZIndex Then
                Return -1
            Else
                Return 0
            End If
        End Function
    End Class
    ''' <summary>
    ''' Sorts a copy and assigns a new array, so the array passed to SetObjects is not reordered.
    ''' List.Sort is not stable, so objects with equal ZIndex may swap places.
    ''' </summary>
    Protected Sub SortObjects()
        Dim objs As New List(Of GraphicsEngine.GraphicsObject)
        objs.AddRange(m_Objects)
        objs.Sort(New UIManagerBase.ZIndexComparer())
        m_Objects = objs.ToArray()
    End Sub


    ''' <summary>
    ''' Must run before any color handler, GetColorUI or SetColorUI, which all use the controls
    ''' created here. Adds four items to dst in this order: the main palette (an Office palette
    ''' clone plus black and white, 12 per row), the recent row, the alpha trackbar host and the
    ''' More Colors button.
    ''' </summary>
    Public Sub CreateColorPicker(ByVal dst As C1.Win.C1Ribbon.RibbonItemCollection)
        Me.m_ColorPicker = New C1.Win.C1Ribbon.RibbonColorPickerItem()
        Me.m_ColorPicker.ColorsPerRow = 12
        Me.m_ColorPicker.Palette = C1.Win.C1Ribbon.RibbonColorPalette.GetColorPalette(C1.Win.C1Ribbon.OfficeColorPalette.Office).Clone("GT")
        Me.m_ColorPicker.ExpandColors = True
        Me.m_ColorPicker.LargeButtons = False
        Me.m_ColorPicker.Palette.Add(Color.Black)
        Me.m_ColorPicker.Palette.Add(Color.White)
        dst.Add(Me.m_ColorPicker)

        Me.m_ColorPickerRecent = New C1.Win.C1Ribbon.RibbonColorPickerItem()
        Me.m_ColorPickerRecent.ColorsPerRow = 12
        Me.m_ColorPickerRecent.ExpandColors = False
        Me.m_ColorPickerRecent.LargeButtons = False
        Me.m_ColorPickerRecent.Palette = C1.Win.C1Ribbon.RibbonColorPalette.GetColorPalette(C1.Win.C1Ribbon.OfficeColorPalette.Office).Clone("GTRecent")
        ' UpdateRecentColors reads m_ColorPickerRecent's palette, so it must come after that
        ' picker and its palette are assigned.
        Me.UpdateRecentColors()
        dst.Add(Me.m_ColorPickerRecent)


        Me.m_ColorPickerAlphaHost = New UITrackBarControlHost()
        ' The trackbar is the host's inner control; assigning it to the WithEvents field hooks up
        ' its ValueChanged and BeginChange handlers.
        Me.m_ColorPickerAlpha = CType(Me.m_ColorPickerAlphaHost.Control, UITrackTextBar)
        Me.m_ColorPickerAlpha.Maximum = ALPHA_MAX
        dst.Add(Me.m_ColorPickerAlphaHost)

        Me.m_ColorPickerMore = New C1.Win.C1Ribbon.RibbonButton()
        Me.m_ColorPickerMore.Text = "More Colors..."
        dst.Add(Me.m_ColorPickerMore)
    End Sub
    ''' <summary>
    ''' Serves both alpha slider moves and main palette picks. Only a palette pick updates the
    ''' recent colors and asks SetColor for an undo step; alpha moves pass False because BeginChange
    ''' has already recorded one. Skipped while Updating, so values pushed by SetColorUI are not
    ''' applied again.
    ''' </summary>
    Private Sub m_ColorPickerAlpha_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ColorPickerAlpha.ValueChanged, m_ColorPicker.SelectedColorChanged
        If Me.Updating = False Then
            Dim c As GraphicsEngine.ColorF = Me.GetColorUI()
            If (Object.ReferenceEquals(Me.m_ColorPicker, sender)) Then
                ' The RecentColors setting is passed to the helper but not saved here, whereas the
                ' dialog path calls My.Settings.Save.
                UIColorHelper.RecentColorsToString(D2DEngine.GDIHelper.ToColor(c), UIColorHelper.RecentColorsFromString(My.Settings.RecentColors), My.Settings.RecentColors)
            End If
            Me.SetColor(c, Object.ReferenceEquals(sender, Me.m_ColorPicker))
        End If
    End Sub

    ''' <summary>
    ''' Records one undo entry when a drag starts, so the ValueChanged calls that follow don't add
    ''' an entry per tick.
    ''' </summary>
    Private Sub m_ColorPickerAlpha_BeginChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ColorPickerAlpha.BeginChange
        Me.AddUndo("Color Alpha")
    End Sub
    
    ''' <summary>
    ''' Copies the chosen recent color into the main picker and the alpha trackbar inside an update
    ''' block, so the other handlers stay quiet. It then applies the combined color with undo.
    ''' </summary>
    Private Sub m_ColorPickerRecent_SelectedColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ColorPickerRecent.SelectedColorChanged
        If Me.Updating = False Then
            Me.SetColorUI(D2DEngine.GDIHelper.FromColor(Me.m_ColorPickerRecent.Color))
            Me.SetColor(Me.GetColorUI(), True)
        End If
    End Sub

    ''' <summary>
    ''' The dialog is modal; while it is open, each apply event sets the color live through
    ''' m_ColorDialog_ColorApplied. Recent colors are stored and settings saved only if HasApplied
    ''' is True after it closes.
    ''' </summary>
    Private Sub m_ColorPickerMore_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ColorPickerMore.Click
        Using frm As New frmColorDialog()
            Me.m_ColorDialog = frm
            frm.RecentColors = UIColorHelper.RecentColorsFromString(My.Settings.RecentColors)
            frm.SelectedColor = D2DEngine.GDIHelper.ToColor(Me.GetColorUI())
            frm.ShowDialog()
            If frm.HasApplied = True Then
                UIColorHelper.RecentColorsToString(frm.SelectedColor, frm.RecentColors, My.Settings.RecentColors)
                My.Settings.Save()
            End If
        End Using
    End Sub

    
    ''' <summary>
    ''' Refills the recent row from the RecentColors setting, keeping at most the first 12 colors
    ''' (one row of ColorsPerRow). If the parse returns Nothing, the row stays empty.
    ''' </summary>
    Protected Sub UpdateRecentColors()
        Dim pal As C1.Win.C1Ribbon.RibbonColorPalette = Me.m_ColorPickerRecent.Palette
        pal.Clear()
        Dim dc() As Color = UIColorHelper.RecentColorsFromString(My.Settings.RecentColors)
        If dc Is Nothing = False Then
            Dim l As Integer = dc.Length
            If l > 12 Then l = 12
            For i As Integer = 0 To l - 1
                pal.Add(dc(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Subclass hook that writes c to the selection; undo says whether to record an undo step
    ''' first. The base does nothing.
    ''' </summary>
    Protected Overridable Sub SetColor(ByVal c As GraphicsEngine.ColorF, ByVal undo As Boolean)

    End Sub

    ''' <summary>
    ''' RGB comes from the main picker and alpha only from the trackbar, which replaces whatever
    ''' alpha the picker color had.
    ''' </summary>
    Protected Function GetColorUI() As GraphicsEngine.ColorF
        Dim col As GraphicsEngine.ColorF = D2DEngine.GDIHelper.FromColor(Me.m_ColorPicker.Color)
        ' VB "/" is floating division, so trackbar 75 gives A = 0.75. The trackbar's range is
        ' 0..ALPHA_MAX.
        col.A = Me.m_ColorPickerAlpha.Value / ALPHA_MAX
        Return col
    End Function

    ''' <summary>
    ''' Inverse of GetColorUI: alpha goes to the trackbar (0.5 becomes 50, converted to Integer by
    ''' VB rounding), and both pickers receive the color made opaque. The update block stops the
    ''' change events this raises from calling SetColor.
    ''' </summary>
    Protected Sub SetColorUI(ByVal c As GraphicsEngine.ColorF)
        Me.BeginUpdate()
        Me.m_ColorPickerAlpha.Value = c.A * ALPHA_MAX
        c.A = 1
        Me.m_ColorPicker.Color = D2DEngine.GDIHelper.ToColor(c)
        Me.m_ColorPickerRecent.Color = D2DEngine.GDIHelper.ToColor(c)
        Me.EndUpdate()
    End Sub

    ''' <summary>
    ''' Mirrors the dialog's applied color into the ribbon controls, then applies it to the
    ''' selection with an undo step.
    ''' </summary>
    Private Sub m_ColorDialog_ColorApplied(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_ColorDialog.ColorApplied
        Me.SetColorUI(D2DEngine.GDIHelper.FromColor(Me.m_ColorDialog.SelectedColor))
        Me.SetColor(Me.GetColorUI(), True)
    End Sub

    ''' <summary>
    ''' Subclass hook called by SetObjects to refresh the controls from m_Objects.
    ''' </summary>
    Protected Overridable Sub UpdateUI()
      
    End Sub
    Protected Function GetFirstObject() As GraphicsEngine.GraphicsObject
        If Me.m_Objects Is Nothing = False AndAlso Me.m_Objects.Length > 0 Then
            Return Me.m_Objects(0)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing rather than an empty array when nothing is selected, and AddUndo(String,
    ''' array) then records nothing.
    ''' </summary>
    Protected Function GetAllObjects() As GraphicsEngine.GraphicsObject()
        If Me.m_Objects Is Nothing = False AndAlso Me.m_Objects.Length > 0 Then
            Return Me.m_Objects
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' True only when two or more objects are selected.
    ''' </summary>
    Protected Function IsMultiSelect() As Boolean
        If Me.m_Objects Is Nothing = False AndAlso Me.m_Objects.Length > 1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Uses the undo stack of the first selected object's root composition, and only when that root
    ''' is a GraphicsComposition. Otherwise it returns Nothing, and the AddUndo, BeginUndo and
    ''' CommitUndo helpers then do nothing.
    ''' </summary>
    Public Overridable Function GetEditorUndo() As GTC.GraphicsEditorUndo
        Dim o As GraphicsEngine.GraphicsObject = Me.GetFirstObject()
        If o Is Nothing = False Then
            Dim c As GTC.GraphicsCompositionBase = o.OwnerComposition
            If c Is Nothing = False Then
                Dim root As GTC.GraphicsCompositionBase = c.GetRootComposition()
                If root Is Nothing = False AndAlso TypeOf (root) Is GraphicsEngine.GraphicsComposition Then
                    Return CType(root, GTC.GraphicsComposition).Undo
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The four Create functions wrap the stack in a monitor: Multi variants cover all selected
    ''' objects and the others only the first, while the XML variants pass True as the last
    ''' argument. Without a selection, the stack and objects passed can be Nothing.
    ''' </summary>
    Public Function CreateUndoMulti(ByVal szDescription As String) As GTC.GraphicsEditorUndoMonitorMulti
        Dim u As GTC.GraphicsEditorUndo = Me.GetEditorUndo()
        Dim m As GTC.GraphicsObject() = Me.GetAllObjects()
        Return New GTC.GraphicsEditorUndoMonitorMulti(u, szDescription, m, False)
    End Function
    Public Function CreateUndo(ByVal szDescription As String) As GTC.GraphicsEditorUndoMonitor
        Dim u As GTC.GraphicsEditorUndo = Me.GetEditorUndo()
        Dim m As GTC.GraphicsObject = Me.GetFirstObject()
        Return New GTC.GraphicsEditorUndoMonitor(u, szDescription, m, False)
    End Function
    Public Function CreateUndoXML(ByVal szDescription As String) As GTC.GraphicsEditorUndoMonitor
        Dim u As GTC.GraphicsEditorUndo = Me.GetEditorUndo()
        Dim m As GTC.GraphicsObject = Me.GetFirstObject()
        Return New GTC.GraphicsEditorUndoMonitor(u, szDescription, m, True)
    End Function
    Public Function CreateUndoXMLMulti(ByVal szDescription As String) As GTC.GraphicsEditorUndoMonitorMulti
        Dim u As GTC.GraphicsEditorUndo = Me.GetEditorUndo()
        Dim m As GTC.GraphicsObject() = Me.GetAllObjects()
        Return New GTC.GraphicsEditorUndoMonitorMulti(u, szDescription, m, True)
    End Function


    ''' <summary>
    ''' Records each named property on each selected object that has it, or only on the first object
    ''' when firstOnly is set, as one committed step.
    ''' </summary>
    Public Sub AddUndo(ByVal szDescription As String, ByVal propertyNames() As String, ByVal firstOnly As Boolean)
        If Me.m_Objects.Length <= 0 Then Return
        Dim u As GTC.GraphicsEditorUndo = Me.GetEditorUndo()
        If u Is Nothing = False Then
            u.Begin(szDescription)
            For Each o As GTC.GraphicsObject In Me.m_Objects
                For Each propertyName As String In propertyNames
                    If o.GetProperty(propertyName) Is Nothing = False Then
                        u.Add(o, propertyName)
                    End If
                Next
                If firstOnly = True Then Exit For
            Next
            u.Commit(True)
        End If
    End Sub
    Public Sub AddUndo(ByVal szDescription As String, ByVal o As GraphicsEngine.GraphicsObject, ByVal prop As String)
        Dim u As GTC.GraphicsEditorUndo = Me.GetEditorUndo()
        If u Is Nothing = False Then
            u.Begin(szDescription)
            u.Add(o, prop)
            u.Commit(True)
        End If
    End Sub


    ''' <summary>
    ''' The BeginUndo overloads open a step and add properties but don't commit it: the caller
    ''' changes the values and then calls CommitUndo, which commits with False.
    ''' </summary>
    Public Sub BeginUndo(ByVal szDescription As String, ByVal propertyName As String, ByVal firstOnly As Boolean)
        Me.BeginUndo(szDescription, New String() {propertyName}, firstOnly)
    End Sub
    Public Sub BeginUndo(ByVal szDescription As String, ByVal propertyNames() As String, ByVal firstOnly As Boolean)
        If Me.m_Objects.Length <= 0 Then Return
        Dim u As GTC.GraphicsEditorUndo = Me.GetEditorUndo()
        If u Is Nothing = False Then
            u.Begin(szDescription)
            For Each o As GTC.GraphicsObject In Me.m_Objects
                For Each propertyName As String In propertyNames
                    If o.GetProperty(propertyName) Is Nothing = False Then
                        u.Add(o, propertyName)
                    End If
                Next
                If firstOnly = True Then Exit For
            Next
        End If
    End Sub
    Public Sub BeginUndo(ByVal szDescription As String, ByVal o As GraphicsEngine.GraphicsObject, ByVal prop As String)
        Dim u As GTC.GraphicsEditorUndo = Me.GetEditorUndo()
        If u Is Nothing = False Then
            u.Begin(szDescription)
            u.Add(o, prop)
        End If
    End Sub
    Public Sub CommitUndo()
        Dim u As GTC.GraphicsEditorUndo = Me.GetEditorUndo()
        If u Is Nothing = False Then
            u.Commit(False)
        End If
    End Sub

    ''' <summary>
    ''' The property overload used by the other AddUndo variants; a single name is wrapped in a
    ''' one-element array.
    ''' </summary>
    Public Sub AddUndo(ByVal szDescription As String, ByVal propertyName As String, ByVal firstOnly As Boolean)
        Me.AddUndo(szDescription, New String() {propertyName}, firstOnly)
    End Sub
    ''' <summary>
    ''' Unlike the property overloads, these AddUndo forms record whole objects with change type
    ''' NewObject, not single properties.
    ''' </summary>
    Public Sub AddUndoMulti(ByVal szDescription As String)
        Me.AddUndo(szDescription, Me.GetAllObjects())
    End Sub

    Public Sub AddUndo(ByVal szDescription As String)
        Me.AddUndo(szDescription, Me.GetFirstObject())
    End Sub
    Public Sub AddUndo(ByVal szDescription As String, ByVal o As GraphicsEngine.GraphicsObject)
        Dim u As GTC.GraphicsEditorUndo = Me.GetEditorUndo()
        If u Is Nothing = False AndAlso o Is Nothing = False Then
            u.Begin(szDescription)
            u.Add(o, GraphicsEngine.GraphicsEditorChangeType.NewObject)
            u.Commit(False)
        End If
    End Sub
    Public Sub AddUndo(ByVal szDescription As String, ByVal oo() As GraphicsEngine.GraphicsObject)
        Dim u As GTC.GraphicsEditorUndo = Me.GetEditorUndo()
        If u Is Nothing = False AndAlso oo Is Nothing = False Then
            u.Begin(szDescription)
            For Each o As GTC.GraphicsObject In oo
                u.Add(o, GraphicsEngine.GraphicsEditorChangeType.NewObject)
            Next
            u.Commit(False)
        End If
    End Sub
    ''' <summary>
    ''' Every BeginUpdate needs a matching EndUpdate. The counter is not clamped, so an extra
    ''' EndUpdate makes it negative and keeps Updating False through the next BeginUpdate.
    ''' </summary>
    Protected Sub BeginUpdate()
        Me.m_UpdatingCount += 1
    End Sub
    Protected Sub EndUpdate()
        Me.m_UpdatingCount -= 1
    End Sub

    Protected ReadOnly Property Updating() As Boolean
        Get
            If Me.m_UpdatingCount > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Walks backwards so that removing an item doesn't shift the ones still to be visited. Buttons
    ''' and toggle buttons are unhooked from itemClick; every item is removed and disposed. The menu
    ''' ends with a single None button wired to itemClick.
    ''' </summary>
    Protected Sub ClearObjectMenu(ByVal mnu As C1.Win.C1Ribbon.RibbonMenu, ByVal itemClick As System.EventHandler)
        For i As Integer = mnu.Items.Count - 1 To 0 Step -1
            Dim it As C1.Win.C1Ribbon.RibbonItem = mnu.Items(i)
            If TypeOf (it) Is C1.Win.C1Ribbon.RibbonButton Then
                RemoveHandler CType(mnu.Items(i), C1.Win.C1Ribbon.RibbonButton).Click, itemClick
            ElseIf TypeOf (it) Is C1.Win.C1Ribbon.RibbonToggleButton Then
                RemoveHandler CType(mnu.Items(i), C1.Win.C1Ribbon.RibbonToggleButton).PressedChanged, itemClick
            End If
            mnu.Items.Remove(it)
            it.Dispose()
        Next
        AddHandler CType(mnu.Items.Add(NONE_VALUE), C1.Win.C1Ribbon.RibbonButton).Click, itemClick
    End Sub
    ''' <summary>
    ''' After the None item, lists every other object in the first selected object's composition as
    ''' a toggle button or plain button. All items share itemClick, and each item's Text is the
    ''' object's Name.
    ''' </summary>
    Protected Sub FillObjectMenu(ByVal mnu As C1.Win.C1Ribbon.RibbonMenu, ByVal itemClick As System.EventHandler, _
                                 Optional ByVal toggleButton As Boolean = False)
        Me.ClearObjectMenu(mnu, itemClick)

        Dim o As GraphicsEngine.GraphicsObject = Me.GetFirstObject()
        If o Is Nothing = False Then
            Dim c As GraphicsEngine.GraphicsCompositionRenderBase = CType(o.OwnerComposition, GraphicsEngine.GraphicsCompositionRenderBase)
            If c Is Nothing = False Then
                For Each tobj As GTC.GraphicsObject In c.Objects
                    ' Skips the selected object itself, compared by reference rather than by name.
                    If Object.ReferenceEquals(tobj, o) = False Then
                        If toggleButton = True Then
                            Dim it As New C1.Win.C1Ribbon.RibbonToggleButton()
                            it.Text = tobj.Name
                            AddHandler it.PressedChanged, itemClick
                            mnu.Items.Add(it)

                        Else
                            Dim it As C1.Win.C1Ribbon.RibbonButton = CType(mnu.Items.Add(tobj.Name), C1.Win.C1Ribbon.RibbonButton)
                            AddHandler it.Click, itemClick
                        End If
                    End If
                Next
            End If
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls


    ''' <summary>
    ''' Subclass cleanup hook; the disposedValue check lets it run once however often Dispose is
    ''' called.
    ''' </summary>
    Protected Overridable Sub DisposeInternal()

    End Sub

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            Me.DisposeInternal()
        End If
        Me.disposedValue = True
    End Sub


#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
