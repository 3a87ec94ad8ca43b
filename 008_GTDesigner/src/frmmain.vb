' Main designer window. It creates a rendering instance for a document, draws it through a native
' window over the preview control, and hands it to ribbon managers for objects, transitions,
' formatting, text, brushes, effects, styles and data. Startup must run before Load, because
' UpdateInstance relies on the object and transitions managers that Startup creates. New, open,
' PSD import and recent-file actions all pass through UpdateInstance, which swaps in the new
' instance and disposes the old one. Pan and zoom share one vector that ResizePreview maps onto
' the scrollbars, and an update counter mutes the scroll events that those changes raise.
Partial Public Class frmmain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the object list and selection, and raises the selection, edit and function-key events
    ''' handled below; every tab manager receives its selected objects.
    ''' </summary>
    Private WithEvents m_Objects As UIObjectsManager

    ''' <summary>
    ''' Starts as None; nothing in this class reads or assigns it after this.
    ''' </summary>
    Private m_CurrentEvent As GraphicsEngine.GraphicsEventType = GraphicsEngine.GraphicsEventType.None

    ''' <summary>
    ''' X and Y are the pan in document units and Z is the zoom factor, so (0, 0, 1) means centred
    ''' at 100%.
    ''' </summary>
    Private m_PanZoom As New GraphicsEngine.GraphicsVector(0, 0, 1)

    ''' <summary>
    ''' A nesting counter rather than a flag, so paired BeginUpdate/EndUpdate calls can nest; the
    ''' scrollbar handlers ignore events while it is above zero.
    ''' </summary>
    Private m_Updating As Integer = 0

    Public Sub BeginUpdate()
        m_Updating += 1
    End Sub

    Public Sub EndUpdate()
        m_Updating -= 1
    End Sub

    Public Function IsUpdating() As Boolean
        If m_Updating > 0 Then Return True
        Return False
    End Function

    Private Sub SetupTransitionsTab()
        ' Passes the transitions ribbon controls into one manager; UpdateInstance later gives it
        ' the composition, and the timer drives it through Tick.
        m_Transitions = New UIAnimationsManager(GTMain.Licensing.Animations, rStoryboards, gTransitions, glTransitions, _
                                                cmdTransitionsPlayStop, cmdPlayInOut, cboTransition, cboTransitionDelay, cboTransitionDuration, _
                                                chkReverse, cboAnimationStyle, cmdClockPlay, _
                                                cmdClockPause, gDirection, cboTransitionSpeed, gTransitionOptions, gTransitionOptionsContinuous, _
                                                New C1.Win.C1Ribbon.RibbonToggleButton() {tbTransition1, tbTransition2, tbTransition3}, _
                                                cmdPrevEvent, cmdNextEvent, mnuStoryboardCopyTo, cmdPlayTransitions, _
                                                cmdPlayInOutTransitions, gTransitionExtra, cboAxis)
    End Sub

    Private Sub frmmain_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        ' Re-fits the preview whenever the window is activated, so the layout matches any size
        ' change made while it was inactive.
        ResizePreview()
    End Sub

    Private Sub frmmain_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Releases the rendering instance, the managers that own resources and the native window,
        ' and only then shuts the shared engine down last.
        If m_Instance IsNot Nothing Then m_Instance.Dispose()

        If m_Objects IsNot Nothing Then m_Objects.Dispose()

        If m_Text IsNot Nothing Then m_Text.Dispose()

        If m_Window IsNot Nothing Then m_Window.Dispose()

        GTMain.Shutdown()
    End Sub

    ''' <summary>
    ''' Clears the filename so a later Save asks for a location, builds an empty document sized for
    ''' the format and makes it the current instance.
    ''' </summary>
    Private Sub CreateNew(ByVal fmt As GraphicsEngine.GraphicsFormat)
        'Remove the existing filename
        m_Filename = Nothing

        'Set the format
        Dim sz = GraphicsEngine.GraphicsHelper.GetSizeFromFormat(fmt)

        'Create a new default document
        Dim d = New GraphicsEngine.GraphicsDocument(sz.Width, sz.Height)

        'Create a new instance
        Dim i = GTMain.Factory.CreateInstance(d)

        'Update the current instance
        UpdateInstance(i)
    End Sub

    ''' <summary>
    ''' Swaps in a new rendering instance: points it at the native window, shows the grid, copies
    ''' the safe-area toggle and rebinds the object and transitions managers, all before the old
    ''' instance is disposed.
    ''' </summary>
    Private Sub UpdateInstance(ByVal i As GraphicsEngine.GraphicsInstance)
        Dim prev = m_Instance

        m_Instance = i

        ' m_Window must already exist, which is why Load builds it before calling CreateNew.
        m_Instance.SetWindowDestination(m_Window)

        m_Instance.GridVisible = True

        'Update safe area visibility
        m_Instance.SafeAreasVisible = cmdSafeAreas.Pressed

        'Update objects
        m_Objects.SetInstance(m_Instance)

        'Update transitions
        m_Transitions.SetComposition(m_Instance.Composition)
        ' Rebuilds the animation lists for the composition that was just set.
        m_Transitions.UpdateAnimations()

        'Refresh
        m_Instance.Invalidate()

        'Get rid of the existing
        If prev IsNot Nothing Then
            ' Skips disposal when the same instance is passed in again, which would otherwise
            ' dispose the one now in use.
            If Not Object.ReferenceEquals(m_Instance, prev) Then prev.Dispose()
        End If

        'Reset the control
        FitToWindow()
    End Sub

    ''' <summary>
    ''' SetupTabs runs first because the managers it creates receive the objects manager straight
    ''' after. The object and transitions managers must exist before Load calls CreateNew, since
    ''' UpdateInstance uses both.
    ''' </summary>
    Public Sub Startup()
        SetupTabs()

        ' Creates the manager that owns the preview interaction, object list, selection, undo/redo
        ' and clipboard buttons.
        m_Objects = New UIObjectsManager(GTMain.Factory, pctPreview, oObjects, cmdAddObject, cmdDeleteObject, rMenu, lblPosition, _
                                         cmdUndoSmall, cmdRedoSmall, cmdCutSmall, cmdCopySmall, cmdPasteSmall, _
                                         cmdUndoBig, cmdRedoBig, cmdCut, cmdCopy, cmdPaste)

        'Style sets need the an object manager
        m_Styles.SetObjectManager(m_Objects)

        'Arrange objects need an object manager
        m_Arrange.SetObjectManager(m_Objects)

        'Make sure the context menu items can be controlled
        m_Objects.SetupContextMenu(ctxRightClick)
        ' Every manager registers its own entries on the same shared right-click menu.
        m_FillBrush.SetupContextMenu(ctxRightClick)
        m_StrokeBrush.SetupContextMenu(ctxRightClick)
        m_Arrange.SetupContextMenu(ctxRightClick)
        m_Format.SetupContextMenu(ctxRightClick)
    End Sub

    ''' <summary>
    ''' Sets up theme, title, scaling and the preview window, creates a default Full HD document,
    ''' starts the timer and fills the recent list.
    ''' </summary>
    Private Sub frmmain_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Try
            ' Any exception during load is reported and then ends the application, since the form
            ' cannot run without a working instance.
            GraphicsUI.ThemeManager.SetupForm(Me)

            UIHelper.Title = GTMain.Licensing.Title

            ' Scales the toolbar icons for the current DPI before any document is shown.
            UpdateUIScaling()

            'PSD import?
            cmdImportPSD.Enabled = GTMain.Licensing.PSDImport

            'Setup the HWND window
            Dim h As IntPtr = pctPreview.Handle
            ' The native window wraps the preview control's handle, and every instance renders
            ' into it.
            m_Window = New D2DEngine.HwndWindow(h)

            ' Creates the starting document before UpdateTitle, which reads the instance's
            ' document format and needs an instance to exist.
            CreateNew(GraphicsEngine.GraphicsFormat.FullHD)

            UpdateTitle()


            'Start updating
            timTick.Enabled = True

            'Apply recent
            RefreshRecent()

            'Look for a command line argument
            If My.Application.CommandLineArgs.Count = 1 Then
                ' A file is opened only when exactly one argument is given; any other count keeps
                ' the blank document.
                Dim szOpen As String = My.Application.CommandLineArgs(0)
                OpenDocument(szOpen)
            End If

        Catch ex As Exception
            UIHelper.ShowError(ex, "Load")
            End
        End Try
    End Sub

    ''' <summary>
    ''' Sets the toolbar image size to 32x32 scaled for DPI. AutoSize stays off while the layout is
    ''' suspended and comes back on after ResumeLayout, so the strip sizes itself once to the new
    ''' images.
    ''' </summary>
    Private Sub UpdateUIScaling()
        With tControls
            .SuspendLayout()
            .AutoSize = False
            .ImageScalingSize = GraphicsUI.DPIHelper.ScaleSize(New System.Drawing.Size(32, 32))
            .ResumeLayout()
            .AutoSize = True
        End With
    End Sub

    ''' <summary>
    ''' Sends one selection array to every tab manager so that all ribbon tabs show the same
    ''' objects.
    ''' </summary>
    Private Sub m_Objects_SelectedObjectsChanged(sender As Object, e As System.EventArgs) Handles m_Objects.SelectedObjectsChanged
        Dim objs = m_Objects.GetSelectedObjects()
        Dim prim = m_Objects.GetFirstSelectedObject()

        ' When no objects are selected but the manager reports a first selected object, that
        ' object alone is used, so the tabs still have a target.
        If objs.Length = 0 Then
            If prim IsNot Nothing Then objs = New GraphicsEngine.GraphicsObject() {prim}
        End If

        m_Transitions.SetObjects(objs)
        m_Effects.SetObjects(objs)
        m_Format.SetObjects(objs)
        m_Arrange.SetObjects(objs)
        m_FillBrush.SetObjects(objs)
        m_StrokeBrush.SetObjects(objs)
        m_Text.SetObjects(objs)
        m_Styles.SetObjects(objs)
        m_Data.SetObjects(objs)
    End Sub

    ''' <summary>
    ''' Redoes the preview layout whenever the content panel changes size.
    ''' </summary>
    Private Sub pContent_ClientSizeChanged(sender As Object, e As System.EventArgs) Handles pContent.ClientSizeChanged
        ResizePreview()
    End Sub

    ''' <summary>
    ''' Lays out the scrollbars and preview control for the current panel size and zoom, then pushes
    ''' the pan and zoom to the instance. Exceptions are logged and not shown, since this runs often
    ''' from resize and scroll events.
    ''' </summary>
    Private Sub ResizePreview()
        Try
            'Store the size
            Dim sz = pContent.Size

            'Reset the Z
            If m_PanZoom.Z <= 1 Then
                ' At zoom 1 or less the whole document fits, so any pan left from an earlier zoom
                ' is dropped.
                m_PanZoom.X = 0
                m_PanZoom.Y = 0
            End If

            'Update the pan
            BeginUpdate()

            ' Both bars always get their position and size, even while hidden, so their values
            ' stay in step with the pan when the zoom rises later.
            ContentVScroll.Left = sz.Width - ContentVScroll.Width
            ContentVScroll.Top = 0
            ContentVScroll.Height = sz.Height - ContentHScroll.Height
            ' Setting Value raises ValueChanged on the vertical bar; the counter raised above
            ' makes that handler exit instead of calling back into this method.
            ContentVScroll.Value = ScrollFromPan(m_PanZoom.Y, True)

            ContentHScroll.Left = 0
            ContentHScroll.Top = sz.Height - ContentHScroll.Height

            ContentHScroll.Width = sz.Width - ContentVScroll.Width
            ContentHScroll.Value = ScrollFromPan(m_PanZoom.X, False)

            'If the Z > 1 need scrollbars
            If m_PanZoom.Z > 1 Then
                ContentVScroll.Visible = True
                ContentHScroll.Visible = True

                ' With bars showing, the preview shrinks to the area they leave free; for a
                ' 1000x600 panel with 17-pixel bars it becomes 983x583.
                sz.Width = ContentHScroll.Width
                sz.Height = ContentVScroll.Height
            Else
                ContentVScroll.Visible = False
                ContentHScroll.Visible = False
            End If
            EndUpdate()

            'Adjust the control
            pctPreview.SetBounds(0, 0, sz.Width, sz.Height)

            'Update window
            Dim w As D2DEngine.HwndWindow = m_Window
            ' The native window rereads its client size after the preview control is resized, so
            ' the drawing surface matches the new bounds.
            If w IsNot Nothing Then w.UpdateClientSize()

            'Store the pan
            If m_Instance IsNot Nothing Then m_Instance.SetPanZoom(m_PanZoom)
        Catch ex As Exception
            GraphicsEngine.GraphicsLogging.WriteError(ex, "ResizePreview")
        End Try
    End Sub

    ''' <summary>
    ''' Maps a pan offset to a scrollbar value in the range -1000 to 1000, where ±1000 is a pan of
    ''' half the instance's size. With height 1080 and y True, a pan of 270 becomes 270 / 540 * 1000
    ''' = 500; a pan of 800 becomes about 1481 and is clamped to 1000. With no instance the result
    ''' is 0.
    ''' </summary>
    Public Function ScrollFromPan(ByVal z As Single, ByVal y As Boolean) As Integer
        'Get the instance
        If m_Instance Is Nothing Then Return 0

        'Create 2000 increments
        If y Then
            'Divide the pan by half our height then multiply by a thousand
            z /= (m_Instance.Size.Height / 2)
        Else
            'Divide the pan by half our width then multiply by a thousand
            z /= (m_Instance.Size.Width / 2)
        End If

        'Now multiply by a thousand
        z *= 1000

        'Return a number between -1000 and 1000 (inclusive)
        If z > 1000 Then
            Return 1000
        ElseIf z < -1000 Then
            Return -1000
        Else
            ' CInt rounds to the nearest integer, with halves going to the even neighbour.
            Return CInt(z)
        End If
    End Function

    ''' <summary>
    ''' Inverse of ScrollFromPan: with height 1080 and y True, a value of 500 becomes 0.5 * 540 =
    ''' 270. Values outside ±1000 are not clamped here, but the scrollbar limits keep the input in
    ''' range.
    ''' </summary>
    Public Function PanFromScroll(ByVal i As Integer, ByVal y As Boolean) As Single
        'Get the instance
        If m_Instance Is Nothing Then Return 0

        'Reduce to percentage
        Dim z As Single = i
        ' Working in Single prevents integer division from cutting 500 / 1000 down to 0.
        z /= 1000

        'Now we need to multiply by the height and half it
        If y Then
            Return z * (m_Instance.Size.Height / 2)
        Else
            Return z * (m_Instance.Size.Width / 2)
        End If
    End Function

    Private Sub Benchmark(ByVal d As String)
        ' Starts the shared stopwatch only on the first call; later calls leave it running.
        If m_StopWatch Is Nothing Then
            m_StopWatch = Stopwatch.StartNew()
        End If
    End Sub

    ''' <summary>
    ''' Creates the ribbon tab managers; Startup hands some of them the objects manager, which is
    ''' built after this returns.
    ''' </summary>
    Private Sub SetupTabs()
        SetupHomeTab()
        SetupFormatTab()
        SetupTransitionsTab()
        SetupEffectsTab()
        SetupStylesTab()
        SetupDataTab()
    End Sub

    Private Sub SetupDataTab()
        ' Binds the data tab's table and its visibility and colour options to one manager.
        m_Data = New UIDataManager(tData, chkDataHidden, chkDataNoEvents, chkDataVisible, chkDataTextColor)
    End Sub

    Private Sub SetupFormatTab()
        ' Most arguments are the inner editors of ribbon host controls, reached through .Control,
        ' grouped by location, size, radius, rotation, ticker, image and bounding settings.
        m_Format = New UIFormatManager(rFormat, txtLocationX.Control, txtLocationY.Control, txtLocationZ.Control, _
                                     txtDimensionsWidth.Control, txtDimensionsHeight.Control, txtDimensionsDepth.Control, _
                                     galGeometry, _
                                     gRadius, txtRadiusX.Control, txtRadiusY.Control, cmdRadiusReset, _
                                     gRotate, txtRotateX.Control, txtRotateY.Control, txtRotateZ.Control, _
                                     gTicker, cboTickerType, cboTickerSpeed, cboTickerDirection, _
                                     gImage, cmdImageBrowse, cboImageSize, cboCompositingMode, _
                                     gGeometry, gAdvanced, _
                                     gBounding, mnuBoundingSource, txtBoundingX0.Control, txtBoundingX1.Control, txtBoundingY0.Control, txtBoundingY1.Control, cboAnchor)
    End Sub

    Private Sub SetupHomeTab()
        ' Text manager
        m_Text = New UITextManager(GTMain.UIDevice, cboRFontName.Control, cboRFontSize.Control, _
                                   cmdItalic, cmdUnderline, cmdStrikethrough, _
                                   cmdTextLeft, cmdTextCenter, cmdTextRight, cmdTextJustify, _
                                   cmdTextVAlignTop, cmdTextVAlignMiddle, cmdTextVAlignBottom, _
                                   cmdWordWrapping, cmdUppercase, _
                                   New C1.Win.C1Ribbon.RibbonGroup() {gFont, gText}, _
                                   mnuTextAutoSize, cmdRTL, cboFontWeight, mnuTextLineHeight, mnuTextLetterSpacing)

        ' The arrange manager receives the preview control as well as the ordering, alignment,
        ' docking and grouping commands.
        m_Arrange = New UIArrangeManager(pctPreview, cmdBringForward, cmdSendBackward, _
                                         cmdAlignLeft, cmdAlignCenter, cmdAlignRight, _
                                         cmdAlignTop, cmdAlignMiddle, cmdAlignBottom, _
                                         cmdDockTop, cmdDockFill, cmdDockLeft, cmdDockRight, cmdDockBottom, _
                                         New C1.Win.C1Ribbon.RibbonGroup() {gArrange}, cmdGroup, mnuAlign, mnuDock)

        'Create the fill brush manager
        m_FillBrush = New UIBrushManager(mnuFillBrush, Nothing, Nothing, _
                                         New C1.Win.C1Ribbon.RibbonGroup() {gFillBrush}, Nothing)

        'Create the stroke brush manager
        m_StrokeBrush = New UIBrushManager(mnuStrokeBrush, cboStrokeStyle, cboStrokeThickness, _
                                            New C1.Win.C1Ribbon.RibbonGroup() {gStrokeBrush}, cboStrokeCorners)
    End Sub

    Private Sub SetupEffectsTab()
        ' The four crop track bars are passed as one array, followed by the feather bar and the
        ' reset buttons.
        m_Effects = New UIEffectsManager(GTMain.Preview, rEffects, _
                                         skewX, skewY, galReflection, galShadow, _
                                         chkVertical, chkHorizontal, mnuMask, tbTransparencyHost, _
                                         New UITrackTextBar() {tbCropX0.Control, tbCropX1.Control, tbCropY0.Control, tbCropY1.Control}, tbCropFeather.Control, cmdCropReset, cmdSkewReset)
    End Sub

    Private Sub SetupStylesTab()
        ' Style sets get the shared factory, which Startup pairs with the objects manager.
        m_Styles = New UIStylesManager(GTMain.Factory, tStyles, mnuStyleSets, galStyles)
    End Sub

    ''' <summary>
    ''' One handler serves every shape tool. The image tool adds an object at once, and the others
    ''' arm the editor to draw the object named by the button's text, leaving that button checked
    ''' until the next mouse-up in the preview.
    ''' </summary>
    Private Sub toolRectangle_Click(sender As Object, e As System.EventArgs) Handles toolText.Click, toolRectangle.Click, toolEllipse.Click, toolTriangle.Click, toolRightTriangle.Click, toolImage.Click, toolText3D.Click, toolTicker.Click, toolQRCode.Click
        Try
            ' Nothing happens when no layer is selected, because new objects are created inside
            ' that layer's composition.
            Dim layer = oObjects.GetFirstSelectedLayer()

            If layer IsNot Nothing Then
                'Check the tool
                If Object.ReferenceEquals(sender, toolImage) Then
                    'Create a new image
                    Dim i As New GraphicsEngine.ImageObject(layer.Composition)
                    ' The image object is added only if a bitmap is chosen; a cancelled browse
                    ' disposes it so its resources are not held.
                    If D2DEngine.UIGraphicsHelper.BrowseBitmap(layer.Composition, i.Bitmap) Then
                        layer.Composition.Editor.AddImageObject(i)
                    Else
                        'Dispose the image object
                        i.Dispose()
                    End If

                    ' Clears any pending object in both outcomes, so an earlier armed tool does
                    ' not stay active after the image.
                    layer.Composition.Editor.ClearPendingObject()

                    'Nothing more to do
                    Exit Sub
                End If

                'Get the tool button
                Dim button As ToolStripButton = sender

                'Uncheck all the buttons
                UncheckAllTools()

                'Get the selected object
                layer = oObjects.GetFirstSelectedLayer()

                'Create the new object
                layer.Composition.Editor.CreateObject = button.Text

                'Check this button
                button.Checked = True
            End If
        Catch ex As Exception
            ' Errors from creating or browsing are shown and leave the current tool state as it
            ' was.
            UIHelper.ShowError(ex, "NewObject")
        End Try
    End Sub

    ''' <summary>
    ''' Every item in tControls must be a ToolStripButton, since the loop casts each one to that
    ''' type.
    ''' </summary>
    Private Sub UncheckAllTools()
        For Each item As ToolStripButton In tControls.Items
            item.Checked = False
        Next
    End Sub

    ''' <summary>
    ''' Builds the window caption from the product title and the file name, or "Untitled" when there
    ''' is no filename, and keeps that name in m_Title for the save prompt. It reads the current
    ''' instance's format, so an instance must exist.
    ''' </summary>
    Private Sub UpdateTitle()
        Dim szTitle = "Untitled"

        If Not String.IsNullOrEmpty(m_Filename) Then
            szTitle = IO.Path.GetFileName(m_Filename)
        End If

        Me.Text = UIHelper.Title & " - " & szTitle

        lblFormat.Text = m_Instance.Document.Format.ToString()

        m_Title = szTitle
    End Sub

    Private Sub SaveDocument()
        ' Leaves the filename and document untouched when the dialog is cancelled; PromptSave
        ' relies on this to detect a cancelled save.
        Using dlg As New System.Windows.Forms.SaveFileDialog()
            dlg.DefaultExt = ".gtzip"
            dlg.Filter = GT_FILTER

            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                SaveDocument(dlg.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Serialises the composition by extension: ".gtzip" in any letter case writes a zip with a
    ''' 640x360 thumbnail, and any other extension writes the plain document. The instance then
    ''' takes the saved document, and the filename, title and recent list are updated.
    ''' </summary>
    Private Sub SaveDocument(ByVal szFilename As String)
        Dim d As GraphicsEngine.GraphicsDocumentXML = Nothing

        'Determine if we are saving to open format
        If IO.Path.GetExtension(szFilename).ToLower() = ".gtzip" Then
            'Save to zip
            d = m_Instance.Composition.ToZip(True)

            'Create the thumbnail
            DirectCast(d, GraphicsEngine.GraphicsDocumentZip).Thumbnail = m_Instance.CreateThumbnail(New GraphicsEngine.GraphicsSize(640, 360), True)
        Else
            'Save the instance
            d = m_Instance.Composition.ToDocument()
        End If

        'Save the document
        d.Save(szFilename)

        'Update the instance
        m_Instance.UpdateDocument(d)

        'Update the file
        m_Filename = szFilename

        'Clear the objects
        oObjects.Clear()

        'Update the header
        UpdateTitle()

        'Add to recent
        AddRecent(szFilename)
    End Sub

#Region "Update Loop"
    ''' <summary>
    ''' Each timer tick advances the transitions playback and shows the renderer's frame rate.
    ''' </summary>
    Private Sub timTick_Tick(sender As Object, e As System.EventArgs) Handles timTick.Tick
        m_Transitions.Tick()

        'Refresh Graphics
        If GTMain.Factory IsNot Nothing Then
            lblFPS.Text = GTMain.Factory.Renderer.FPS & " FPS"
        End If
    End Sub
#End Region

#Region "Ribbon Items"
    ''' <summary>
    ''' Asks to save any changes, then creates a blank document in the format picked in the dialog;
    ''' cancelling either step leaves the current document open.
    ''' </summary>
    Private Sub cmdNew_Click(sender As Object, e As System.EventArgs) Handles cmdNew.Click
        Try
            'Prompt to save
            If PromptSave() = False Then Exit Sub

            'Prompt for a multimedia type
            Using f As New frmNewDocument()
                If f.ShowDialog() = DialogResult.OK Then
                    'Get the type
                    Dim fmt As GraphicsEngine.GraphicsFormat = UIHelper.GetEnumFromCombo(f.cboFormat, fmt)

                    'Add a new document
                    CreateNew(fmt)

                    'Clear object selection
                    oObjects.Clear()

                    'Update header
                    UpdateTitle()
                End If
            End Using
        Catch ex As Exception
            UIHelper.ShowError(ex, "New")
        End Try
    End Sub

    ''' <summary>
    ''' Asks to save any changes, then opens a chosen document file; a failure to open is reported
    ''' and the current document stays.
    ''' </summary>
    Private Sub cmdOpen_Click(sender As Object, e As System.EventArgs) Handles cmdOpen.Click
        Try
            'Prompt to save
            If PromptSave() = False Then Exit Sub

            'Browse for a GT file
            Using dlg As New System.Windows.Forms.OpenFileDialog()
                dlg.CheckFileExists = True
                dlg.DefaultExt = ".gtzip"
                dlg.Filter = GT_FILTER

                If dlg.ShowDialog() = DialogResult.OK Then
                    OpenDocument(dlg.FileName)
                End If
            End Using
        Catch ex As Exception
            UIHelper.ShowError(ex, "Open")
        End Try
    End Sub

    ''' <summary>
    ''' The instance is replaced first, so if opening throws, the filename, selection and title keep
    ''' their earlier values.
    ''' </summary>
    Private Sub OpenDocument(ByVal szFilename As String)
        'Open the instance
        UpdateInstance(GTMain.Factory.OpenInstance(szFilename))

        'Update the file
        m_Filename = szFilename

        'Clear the objects
        oObjects.Clear()

        'Update the header
        UpdateTitle()

        'Add to recent
        AddRecent(szFilename)
    End Sub

    ''' <summary>
    ''' Paths are stored in lowercase, so a file reopened from this list shows a lowercase name in
    ''' the title.
    ''' </summary>
    Private Sub AddRecent(ByVal szFilename As String)
        'Make sure its lowercase
        szFilename = szFilename.ToLower()

        'Add to the settings list
        Dim settings As New GraphicsUI.GraphicsSettings()
        settings.AddRecent(szFilename)
        settings.Save()
        RefreshRecent()
    End Sub

    ''' <summary>
    ''' Rebuilds the recent-files pane: each entry shows the file name, keeps the full path as its
    ''' tooltip, description and tag, and is wired to RecentClick.
    ''' </summary>
    Private Sub RefreshRecent()
        'Add recent
        rAppMenu.RightPaneItems.ClearAndDisposeItems()

        'Add items
        Dim settings As New GraphicsUI.GraphicsSettings()
        Dim list = settings.GetRecent()
        For i = 0 To list.Length - 1
            Dim szItem As String = list(i)

            Dim c As New C1.Win.C1Ribbon.RibbonListItem()
            Dim l As New C1.Win.C1Ribbon.RibbonLabel()

            l.Text = IO.Path.GetFileName(szItem)
            l.SmallImage = Nothing
            l.Description = szItem
            l.ToolTip = szItem

            'Label goes to the tag
            c.Tag = szItem
            c.Items.Add(l)

            ' Items are disposed and rebuilt on every refresh, so each handler is attached to a
            ' fresh item.
            AddHandler c.Click, AddressOf RecentClick

            rAppMenu.RightPaneItems.Add(c)

            ' The check runs after the add, so indexes 0 through 9 are added and the pane shows at
            ' most ten files.
            If i > 8 Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Opens the path stored in the clicked item's tag, after the usual save prompt.
    ''' </summary>
    Private Sub RecentClick(sender As Object, e As System.EventArgs)
        Try
            Dim itm As C1.Win.C1Ribbon.RibbonListItem = sender
            If itm IsNot Nothing Then
                'Prompt to save
                If PromptSave() = False Then Exit Sub

                OpenDocument(itm.Tag)
            End If
        Catch ex As Exception
            UIHelper.ShowError(ex, "Recent")
        End Try
    End Sub

    ''' <summary>
    ''' Converts a chosen PSD file and opens the resulting output file as a new instance.
    ''' </summary>
    Private Sub cmdImportPSD_Click(sender As Object, e As System.EventArgs) Handles cmdImportPSD.Click
        Try
            'Prompt to save
            If PromptSave() = False Then Exit Sub

            'Browse for a PSD file
            Using dlg As New System.Windows.Forms.OpenFileDialog()
                dlg.CheckFileExists = True
                dlg.DefaultExt = ".psd"
                dlg.Filter = "Photoshop Document *.psd|*.psd"

                If dlg.ShowDialog() = DialogResult.OK Then
                    Dim szOutput = PSDImport.Import(dlg.FileName)

                    UpdateInstance(GTMain.Factory.OpenInstance(szOutput))
                    ' The filename is set to empty rather than to the converted file, so the next
                    ' Save asks for a location, and the import is not added to the recent list.
                    m_Filename = ""

                    'Clear the objects
                    oObjects.Clear()

                    'Update the header
                    UpdateTitle()
                End If
            End Using
        Catch ex As Exception
            UIHelper.ShowError(ex, "ImportPSD")
        End Try
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As System.EventArgs) Handles cmdSave.Click
        Try
            ' Saves in place when the document already has a file, and otherwise asks for a
            ' location.
            If String.IsNullOrEmpty(m_Filename) = False Then
                SaveDocument(m_Filename)
            Else
                SaveDocument()
            End If
        Catch ex As Exception
            UIHelper.ShowError(ex, "Save")
        End Try
    End Sub

    Private Sub cmdSaveAs_Click(sender As Object, e As System.EventArgs) Handles cmdSaveAs.Click
        Try
            ' Always asks for a location, even when the document already has a file.
            SaveDocument()
        Catch ex As Exception
            UIHelper.ShowError(ex, "SaveAs")
        End Try
    End Sub

    Private Sub tbZoom_ValueChanged(sender As Object, e As System.EventArgs) Handles tbZoom.ValueChanged
        ' The track bar holds a percentage, so 150 becomes a zoom of 1.5.
        Dim per As Single = tbZoom.Value / 100

        'Add the pan zoom
        m_PanZoom.Z = per

        ' ResizePreview is called directly because FitToWindow sets the bar to 100, which raises
        ' no ValueChanged when it is already 100.
        ResizePreview()
    End Sub



    Private Sub pctPreview_Paint(sender As Object, e As PaintEventArgs) Handles pctPreview.Paint
        ' A paint of the preview control asks the instance to redraw into the native window.
        If m_Instance IsNot Nothing Then m_Instance.Invalidate()
    End Sub

    Private Sub cmdExportPNG_Click(sender As Object, e As System.EventArgs) Handles cmdExportPNG.Click
        Try
            'Export to PNG
            Using dlg As New System.Windows.Forms.SaveFileDialog()
                dlg.Filter = "PNG Files (*.png)|*.png"

                If dlg.ShowDialog() = DialogResult.OK Then
                    ' Writes the current rendering of the instance to the chosen PNG file.
                    m_Instance.SaveSnapshot(dlg.FileName)
                End If
            End Using
        Catch ex As Exception
            UIHelper.ShowError(ex, "ExportPNG")
        End Try
    End Sub
#End Region

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        tControls.Renderer = New UITSRenderer()

    End Sub

    Private Sub toggleActualSize_PressedChanged(sender As Object, e As System.EventArgs)
        ' Re-lays out the preview when the toggle changes.
        ResizePreview()
    End Sub

    ''' <summary>
    ''' Only closes started by the user ask to save; closes for any other reason go ahead without
    ''' the prompt.
    ''' </summary>
    Private Sub frmmain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'Check if we are closing by user
        If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing Then
            'Prompt to save
            If PromptSave() = False Then
                'Cancel the close
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False on Cancel, or on Yes when no file gets saved, which callers treat as "stop".
    ''' No discards changes, and a zero checkpoint count counts as no changes.
    ''' </summary>
    Public Function PromptSave() As Boolean
        'Cant save without the instance
        If m_Instance Is Nothing Then Return True

        'Do we have any changes?
        If m_Instance.Composition.Undo.CheckpointCount <= 0 Then Return True

        'Prompt to save
        Select Case UIHelper.MessageBox("Want to save changes to " & m_Title & "?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel)
            ' Cancel keeps the document open; No falls through to return True and the changes are
            ' discarded.
            Case MsgBoxResult.Cancel
                Return False
            Case MsgBoxResult.Yes
                If String.IsNullOrEmpty(m_Filename) Then
                    SaveDocument()
                    ' SaveDocument() sets the filename only when its dialog is confirmed, so an
                    ' empty filename here means the user backed out of the save.
                    If String.IsNullOrEmpty(m_Filename) Then Return False
                Else
                    SaveDocument(m_Filename)
                End If
        End Select

        Return True
    End Function

    Private Sub pctPreview_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pctPreview.MouseUp
        ' Any mouse-up in the preview returns to the cursor tool, so a shape tool draws only once.
        UncheckAllTools()
        toolCursor.Checked = True
    End Sub

    Private Sub cmdLog_Click(sender As Object, e As System.EventArgs) Handles cmdLog.Click
        ' Copies the current log text into the dialog and moves the caret to the end so the newest
        ' entries are in view.
        frmLog.txtLog.Text = GTMain.Log.ToString()
        frmLog.txtLog.SelectionStart = frmLog.txtLog.TextLength
        frmLog.txtLog.ScrollToCaret()
        frmLog.ShowDialog()
    End Sub

    Private Sub frmmain_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Select Case e.KeyChar
            ' These character codes are Ctrl+Y and Ctrl+Z, which the objects manager handles;
            ' marking them handled stops further processing of the keystroke.
            Case Microsoft.VisualBasic.ChrW(25),
                 Microsoft.VisualBasic.ChrW(26)
                'Undo/redo
                m_Objects.KeyPress(e.KeyChar)
                e.Handled = True
        End Select
    End Sub

    Private Sub cmdHelp_Click(sender As Object, e As System.EventArgs) Handles cmdHelp.Click
        ' Builds the help address from the application's major version and opens it.
        GTMain.BrowseURL("https://help.example/graphics/" & My.Application.Info.Version.Major & "/")
    End Sub

    Private Sub cmdSafeAreas_PressedChanged(sender As Object, e As System.EventArgs) Handles cmdSafeAreas.PressedChanged
        ' Keeps the instance's safe-area display in step with the toggle; UpdateInstance copies
        ' the same state to each new instance.
        If m_Instance IsNot Nothing Then
            m_Instance.SafeAreasVisible = cmdSafeAreas.Pressed
            m_Instance.Invalidate()
        End If
    End Sub

    Private Sub m_Objects_SelectedObjectsEdited(sender As Object, e As System.EventArgs) Handles m_Objects.SelectedObjectsEdited
        ' Lets the format tab refresh its fields after objects were edited in the preview.
        If m_Format IsNot Nothing Then
            m_Format.OnObjectsEdited()
        End If
    End Sub

    Private Sub m_Objects_FunctionKeyPress(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles m_Objects.FunctionKeyPress
        With e
            Select Case .KeyData
                Case Keys.Home
                    ' Home plays the transitions in and out, when the transitions manager exists.
                    If m_Transitions IsNot Nothing Then m_Transitions.PlayInOut()
            End Select
        End With
    End Sub

#Region "Pan"
    ''' <summary>
    ''' Scroll is raised only by user interaction, so layout changes to the horizontal bar do not
    ''' trigger this, and the counter check covers the remaining case.
    ''' </summary>
    Private Sub ContentHScroll_Scroll(sender As Object, e As System.EventArgs) Handles ContentHScroll.Scroll
        If IsUpdating() Then Exit Sub

        'Get the new pan
        Dim pan = PanFromScroll(ContentHScroll.Value, False)

        'Set the pan
        m_PanZoom.X = pan

        'Update the preview
        ResizePreview()
    End Sub

    ''' <summary>
    ''' ValueChanged also fires on code changes, including the mouse-wheel handler and ResizePreview
    ''' itself; the counter check stops the second of these from looping.
    ''' </summary>
    Private Sub ContentVScroll_ValueChanged(sender As Object, e As System.EventArgs) Handles ContentVScroll.ValueChanged
        If IsUpdating() Then Exit Sub

        'Get the new pan
        Dim pan = PanFromScroll(ContentVScroll.Value, True)

        'Set the pan
        m_PanZoom.Y = pan

        'Update the preview
        ResizePreview()
    End Sub

    Private Sub cmdFitWindow_Click(sender As Object, e As System.EventArgs) Handles cmdFitWindow.Click
        FitToWindow()
    End Sub

    ''' <summary>
    ''' Resets the zoom to 100%, which makes ResizePreview drop the pan and hide the scrollbars.
    ''' </summary>
    Private Sub FitToWindow()
        tbZoom.Value = 100
        ResizePreview()
    End Sub
#End Region

    ''' <summary>
    ''' Wheel deltas are divided by 10, so a standard notch of 120 moves 12 units. With Ctrl held it
    ''' changes the zoom percentage, and otherwise it scrolls vertically when the bar is visible.
    ''' </summary>
    Private Sub pctPreview_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        'Got the delta
        Dim scroll As Integer = CInt(e.Delta / 10)

        If UIHelper.IsCtrlKey() Then
            scroll += tbZoom.Value
            If scroll > tbZoom.Maximum Then scroll = tbZoom.Maximum
            If scroll < tbZoom.Minimum Then scroll = tbZoom.Minimum

            ' Zoom never goes below 100% from the wheel, even when the track bar allows a lower
            ' minimum.
            If scroll < 100 Then scroll = 100

            tbZoom.Value = scroll
        Else
            If ContentVScroll.Visible Then
                ' Negated so that rolling the wheel forward (positive delta) lowers the bar value;
                ' 500 becomes 488 after one forward notch, and the ValueChanged handler then
                ' applies the new pan.
                scroll = -scroll

                scroll += ContentVScroll.Value
                If scroll > ContentVScroll.Maximum Then scroll = ContentVScroll.Maximum
                If scroll < ContentVScroll.Minimum Then scroll = ContentVScroll.Minimum

                ContentVScroll.Value = scroll
            End If
        End If
    End Sub

    Private Sub pObjectsHolder_Paint(sender As Object, e As PaintEventArgs) Handles pObjectsHolder.Paint

    End Sub

    Private Sub pObjectsHolder_Resize(sender As Object, e As EventArgs) Handles pObjectsHolder.Resize

    End Sub
End Class
