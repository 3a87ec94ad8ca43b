Partial Class frmmain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmmain))
        Me.timTick = New System.Windows.Forms.Timer(Me.components)
        Me.pContent = New System.Windows.Forms.Panel()
        Me.ContentHScroll = New System.Windows.Forms.HScrollBar()
        Me.ContentVScroll = New System.Windows.Forms.VScrollBar()
        Me.pctPreview = New GTDesigner.UIRenderTarget()
        Me.pLayers = New System.Windows.Forms.Panel()
        Me.pObjectsHolder = New GTDesigner.UIObjectPanel()
        Me.oObjects = New GTDesigner.UIObjectList()
        Me.pLayersToolbar = New System.Windows.Forms.Panel()
        Me.cmdPlayInOutTransitions = New GraphicsUI.UIButton()
        Me.cmdPlayTransitions = New GraphicsUI.UIButton()
        Me.cmdDeleteObject = New GraphicsUI.UIButton()
        Me.cmdAddObject = New GraphicsUI.UIButton()
        Me.pTools = New System.Windows.Forms.Panel()
        Me.tControls = New System.Windows.Forms.ToolStrip()
        Me.toolCursor = New System.Windows.Forms.ToolStripButton()
        Me.toolText = New System.Windows.Forms.ToolStripButton()
        Me.toolRectangle = New System.Windows.Forms.ToolStripButton()
        Me.toolEllipse = New System.Windows.Forms.ToolStripButton()
        Me.toolTriangle = New System.Windows.Forms.ToolStripButton()
        Me.toolRightTriangle = New System.Windows.Forms.ToolStripButton()
        Me.toolImage = New System.Windows.Forms.ToolStripButton()
        Me.toolText3D = New System.Windows.Forms.ToolStripButton()
        Me.toolTicker = New System.Windows.Forms.ToolStripButton()
        Me.toolQRCode = New System.Windows.Forms.ToolStripButton()
        Me.rMenu = New C1.Win.C1Ribbon.C1Ribbon()
        Me.rAppMenu = New C1.Win.C1Ribbon.RibbonApplicationMenu()
        Me.cmdNew = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdOpen = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdSave = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdSaveAs = New C1.Win.C1Ribbon.RibbonButton()
        Me.RibbonSeparator1 = New C1.Win.C1Ribbon.RibbonSeparator()
        Me.cmdImportPSD = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdExportPNG = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdResize = New C1.Win.C1Ribbon.RibbonButton()
        Me.lstRecent = New C1.Win.C1Ribbon.RibbonListItem()
        Me.RibbonBottomToolBar1 = New C1.Win.C1Ribbon.RibbonBottomToolBar()
        Me.RibbonConfigToolBar1 = New C1.Win.C1Ribbon.RibbonConfigToolBar()
        Me.cmdLog = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdHelp = New C1.Win.C1Ribbon.RibbonButton()
        Me.RibbonSeparator4 = New C1.Win.C1Ribbon.RibbonSeparator()
        Me.cmdCutSmall = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdCopySmall = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdPasteSmall = New C1.Win.C1Ribbon.RibbonButton()
        Me.RibbonSeparator3 = New C1.Win.C1Ribbon.RibbonSeparator()
        Me.cmdUndoSmall = New C1.Win.C1Ribbon.RibbonSplitButton()
        Me.cmdRedoSmall = New C1.Win.C1Ribbon.RibbonSplitButton()
        Me.RibbonQat1 = New C1.Win.C1Ribbon.RibbonQat()
        Me.rHome = New C1.Win.C1Ribbon.RibbonTab()
        Me.gUndo = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cmdUndoBig = New C1.Win.C1Ribbon.RibbonSplitButton()
        Me.cmdRedoBig = New C1.Win.C1Ribbon.RibbonSplitButton()
        Me.gClipboard = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cmdCut = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdCopy = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdPaste = New C1.Win.C1Ribbon.RibbonButton()
        Me.gFont = New C1.Win.C1Ribbon.RibbonGroup()
        Me.rtFont = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.cboRFontName = New GTDesigner.UIFontControlHost()
        Me.cboRFontSize = New GTDesigner.UIComboControlHost()
        Me.rtFontStyle = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.cboFontWeight = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.cmdItalic = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.cmdUnderline = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.cmdStrikethrough = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.cmdUppercase = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.cmdRTL = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.gText = New C1.Win.C1Ribbon.RibbonGroup()
        Me.tblTextHAlign = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.cmdTextLeft = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.cmdTextCenter = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.cmdTextRight = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.cmdTextJustify = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.tblTextValign = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.cmdTextVAlignTop = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.cmdTextVAlignMiddle = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.cmdTextVAlignBottom = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.cmdWordWrapping = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.mnuTextAutoSize = New C1.Win.C1Ribbon.RibbonMenu()
        Me.mnuTextLetterSpacing = New C1.Win.C1Ribbon.RibbonMenu()
        Me.mnuTextLineHeight = New C1.Win.C1Ribbon.RibbonMenu()
        Me.gFillBrush = New C1.Win.C1Ribbon.RibbonGroup()
        Me.mnuFillBrush = New C1.Win.C1Ribbon.RibbonMenu()
        Me.RibbonColorPickerItem1 = New C1.Win.C1Ribbon.RibbonColorPickerItem()
        Me.RibbonMenu2 = New C1.Win.C1Ribbon.RibbonMenu()
        Me.RibbonButton1 = New C1.Win.C1Ribbon.RibbonButton()
        Me.RibbonGallery1 = New C1.Win.C1Ribbon.RibbonGallery()
        Me.RibbonGalleryItem1 = New C1.Win.C1Ribbon.RibbonGalleryItem()
        Me.gStrokeBrush = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cboStrokeThickness = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.cboStrokeStyle = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.cboStrokeCorners = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.mnuStrokeBrush = New C1.Win.C1Ribbon.RibbonMenu()
        Me.RibbonColorPickerItem11 = New C1.Win.C1Ribbon.RibbonColorPickerItem()
        Me.RibbonMenu21 = New C1.Win.C1Ribbon.RibbonMenu()
        Me.RibbonButton11 = New C1.Win.C1Ribbon.RibbonButton()
        Me.RibbonGallery11 = New C1.Win.C1Ribbon.RibbonGallery()
        Me.RibbonGalleryItem11 = New C1.Win.C1Ribbon.RibbonGalleryItem()
        Me.gImage = New C1.Win.C1Ribbon.RibbonGroup()
        Me.tbImage = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.cmdImageBrowse = New C1.Win.C1Ribbon.RibbonButton()
        Me.cboImageSize = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.gArrange = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cmdBringForward = New C1.Win.C1Ribbon.RibbonSplitButton()
        Me.cmdSendBackward = New C1.Win.C1Ribbon.RibbonSplitButton()
        Me.mnuAlign = New C1.Win.C1Ribbon.RibbonMenu()
        Me.cmdAlignLeft = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdAlignCenter = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdAlignRight = New C1.Win.C1Ribbon.RibbonButton()
        Me.sepAlign = New C1.Win.C1Ribbon.RibbonSeparator()
        Me.cmdAlignTop = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdAlignMiddle = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdAlignBottom = New C1.Win.C1Ribbon.RibbonButton()
        Me.RibbonToolBar1 = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.mnuDock = New C1.Win.C1Ribbon.RibbonMenu()
        Me.cmdDockTop = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdDockFill = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdDockLeft = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdDockRight = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdDockBottom = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdGroup = New C1.Win.C1Ribbon.RibbonButton()
        Me.gTest = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cmdTest = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdTest2 = New C1.Win.C1Ribbon.RibbonButton()
        Me.tStyles = New C1.Win.C1Ribbon.RibbonTab()
        Me.gStyleOptions = New C1.Win.C1Ribbon.RibbonGroup()
        Me.mnuStyleSets = New C1.Win.C1Ribbon.RibbonMenu()
        Me.gStyles = New C1.Win.C1Ribbon.RibbonGroup()
        Me.galStyles = New C1.Win.C1Ribbon.RibbonGallery()
        Me.rFormat = New C1.Win.C1Ribbon.RibbonTab()
        Me.gLocation = New C1.Win.C1Ribbon.RibbonGroup()
        Me.txtLocationX = New GTDesigner.UIDragNumberBoxHost()
        Me.txtLocationY = New GTDesigner.UIDragNumberBoxHost()
        Me.txtLocationZ = New GTDesigner.UIDragNumberBoxHost()
        Me.gRotate = New C1.Win.C1Ribbon.RibbonGroup()
        Me.txtRotateX = New GTDesigner.UIDragNumberBoxHost()
        Me.txtRotateY = New GTDesigner.UIDragNumberBoxHost()
        Me.txtRotateZ = New GTDesigner.UIDragNumberBoxHost()
        Me.gDimensions = New C1.Win.C1Ribbon.RibbonGroup()
        Me.txtDimensionsWidth = New GTDesigner.UIDragNumberBoxHost()
        Me.txtDimensionsHeight = New GTDesigner.UIDragNumberBoxHost()
        Me.txtDimensionsDepth = New GTDesigner.UIDragNumberBoxHost()
        Me.gRadius = New C1.Win.C1Ribbon.RibbonGroup()
        Me.txtRadiusX = New GTDesigner.UIDragNumberBoxHost()
        Me.txtRadiusY = New GTDesigner.UIDragNumberBoxHost()
        Me.cmdRadiusReset = New C1.Win.C1Ribbon.RibbonButton()
        Me.gGeometry = New C1.Win.C1Ribbon.RibbonGroup()
        Me.galGeometry = New C1.Win.C1Ribbon.RibbonGallery()
        Me.gTicker = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cboTickerType = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.cboTickerDirection = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.cboTickerSpeed = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.gBounding = New C1.Win.C1Ribbon.RibbonGroup()
        Me.mnuBoundingSource = New C1.Win.C1Ribbon.RibbonMenu()
        Me.RibbonSeparator6 = New C1.Win.C1Ribbon.RibbonSeparator()
        Me.txtBoundingX0 = New GTDesigner.UIDragNumberBoxHost()
        Me.txtBoundingX1 = New GTDesigner.UIDragNumberBoxHost()
        Me.RibbonSeparator5 = New C1.Win.C1Ribbon.RibbonSeparator()
        Me.txtBoundingY0 = New GTDesigner.UIDragNumberBoxHost()
        Me.txtBoundingY1 = New GTDesigner.UIDragNumberBoxHost()
        Me.gAdvanced = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cboCompositingMode = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.gAnchor = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cboAnchor = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.rEffects = New C1.Win.C1Ribbon.RibbonTab()
        Me.gOpacity = New C1.Win.C1Ribbon.RibbonGroup()
        Me.tbTransparencyHost = New GTDesigner.UITrackBarControlHost()
        Me.gShadow = New C1.Win.C1Ribbon.RibbonGroup()
        Me.galShadow = New C1.Win.C1Ribbon.RibbonGallery()
        Me.gReflections = New C1.Win.C1Ribbon.RibbonGroup()
        Me.galReflection = New C1.Win.C1Ribbon.RibbonGallery()
        Me.gSkew = New C1.Win.C1Ribbon.RibbonGroup()
        Me.skewX = New GTDesigner.UITrackBarControlHost()
        Me.skewY = New GTDesigner.UITrackBarControlHost()
        Me.cmdSkewReset = New C1.Win.C1Ribbon.RibbonButton()
        Me.gFlipEffect = New C1.Win.C1Ribbon.RibbonGroup()
        Me.chkVertical = New C1.Win.C1Ribbon.RibbonCheckBox()
        Me.chkHorizontal = New C1.Win.C1Ribbon.RibbonCheckBox()
        Me.gMask = New C1.Win.C1Ribbon.RibbonGroup()
        Me.mnuMask = New C1.Win.C1Ribbon.RibbonMenu()
        Me.gCrop = New C1.Win.C1Ribbon.RibbonGroup()
        Me.RibbonToolBar2 = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.tbCropX0 = New GTDesigner.UITrackBarControlHost()
        Me.tbCropX1 = New GTDesigner.UITrackBarControlHost()
        Me.RibbonToolBar3 = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.tbCropY0 = New GTDesigner.UITrackBarControlHost()
        Me.tbCropY1 = New GTDesigner.UITrackBarControlHost()
        Me.RibbonToolBar4 = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.tbCropFeather = New GTDesigner.UITrackBarControlHost()
        Me.cmdCropReset = New C1.Win.C1Ribbon.RibbonButton()
        Me.rStoryboards = New C1.Win.C1Ribbon.RibbonTab()
        Me.gClock = New C1.Win.C1Ribbon.RibbonGroup()
        Me.tlbClock = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.cmdClockPause = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdClockPlay = New C1.Win.C1Ribbon.RibbonButton()
        Me.gPlayback = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cmdTransitionsPlayStop = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdPlayInOut = New C1.Win.C1Ribbon.RibbonButton()
        Me.gStoryboard = New C1.Win.C1Ribbon.RibbonGroup()
        Me.tblTransitions = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.tPlayback1 = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.cboTransition = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.RibbonToolBar5 = New C1.Win.C1Ribbon.RibbonToolBar()
        Me.cmdPrevEvent = New C1.Win.C1Ribbon.RibbonButton()
        Me.cmdNextEvent = New C1.Win.C1Ribbon.RibbonButton()
        Me.mnuStoryboardTools = New C1.Win.C1Ribbon.RibbonMenu()
        Me.mnuStoryboardCopyTo = New C1.Win.C1Ribbon.RibbonMenu()
        Me.cmdAnimationReport = New C1.Win.C1Ribbon.RibbonButton()
        Me.gTransitions = New C1.Win.C1Ribbon.RibbonGroup()
        Me.tbTransition1 = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.tbTransition2 = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.tbTransition3 = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.glTransitions = New C1.Win.C1Ribbon.RibbonGallery()
        Me.gTransitionOptions = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cboTransitionDelay = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.cboTransitionDuration = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.cboAnimationStyle = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.chkReverse = New C1.Win.C1Ribbon.RibbonCheckBox()
        Me.gTransitionOptionsContinuous = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cboTransitionSpeed = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.gDirection = New C1.Win.C1Ribbon.RibbonGroup()
        Me.UiDirectionControlHost1 = New GTDesigner.UIDirectionControlHost()
        Me.gTransitionExtra = New C1.Win.C1Ribbon.RibbonGroup()
        Me.cboAxis = New C1.Win.C1Ribbon.RibbonComboBox()
        Me.tData = New C1.Win.C1Ribbon.RibbonTab()
        Me.gData = New C1.Win.C1Ribbon.RibbonGroup()
        Me.chkDataHidden = New C1.Win.C1Ribbon.RibbonCheckBox()
        Me.chkDataNoEvents = New C1.Win.C1Ribbon.RibbonCheckBox()
        Me.chkDataVisible = New C1.Win.C1Ribbon.RibbonCheckBox()
        Me.RibbonTopToolBar1 = New C1.Win.C1Ribbon.RibbonTopToolBar()
        Me.cStatusBar = New C1.Win.C1Ribbon.C1StatusBar()
        Me.lblFormat = New C1.Win.C1Ribbon.RibbonLabel()
        Me.lblFPS = New C1.Win.C1Ribbon.RibbonLabel()
        Me.RibbonSeparator2 = New C1.Win.C1Ribbon.RibbonSeparator()
        Me.lblPosition = New C1.Win.C1Ribbon.RibbonLabel()
        Me.cmdSafeAreas = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.cmdAlignLock = New C1.Win.C1Ribbon.RibbonToggleButton()
        Me.tbZoom = New C1.Win.C1Ribbon.RibbonTrackBar()
        Me.cmdFitWindow = New C1.Win.C1Ribbon.RibbonButton()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ctxRightClick = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.chkDataTextColor = New C1.Win.C1Ribbon.RibbonCheckBox()
        Me.pContent.SuspendLayout()
        Me.pLayers.SuspendLayout()
        Me.pObjectsHolder.SuspendLayout()
        Me.pLayersToolbar.SuspendLayout()
        Me.pTools.SuspendLayout()
        Me.tControls.SuspendLayout()
        CType(Me.rMenu, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cStatusBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'timTick
        '
        Me.timTick.Interval = 1000
        '
        'pContent
        '
        Me.pContent.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.pContent.Controls.Add(Me.ContentHScroll)
        Me.pContent.Controls.Add(Me.ContentVScroll)
        Me.pContent.Controls.Add(Me.pctPreview)
        Me.pContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pContent.Location = New System.Drawing.Point(38, 118)
        Me.pContent.Name = "pContent"
        Me.pContent.Size = New System.Drawing.Size(1008, 493)
        Me.pContent.TabIndex = 2
        '
        'ContentHScroll
        '
        Me.ContentHScroll.LargeChange = 500
        Me.ContentHScroll.Location = New System.Drawing.Point(269, 420)
        Me.ContentHScroll.Maximum = 1500
        Me.ContentHScroll.Minimum = -1000
        Me.ContentHScroll.Name = "ContentHScroll"
        Me.ContentHScroll.Size = New System.Drawing.Size(463, 20)
        Me.ContentHScroll.TabIndex = 4
        Me.ContentHScroll.Visible = False
        '
        'ContentVScroll
        '
        Me.ContentVScroll.LargeChange = 500
        Me.ContentVScroll.Location = New System.Drawing.Point(969, 48)
        Me.ContentVScroll.Maximum = 1500
        Me.ContentVScroll.Minimum = -1000
        Me.ContentVScroll.Name = "ContentVScroll"
        Me.ContentVScroll.Size = New System.Drawing.Size(20, 305)
        Me.ContentVScroll.TabIndex = 3
        Me.ContentVScroll.Visible = False
        '
        'pctPreview
        '
        Me.pctPreview.BackColor = System.Drawing.Color.Black
        Me.pctPreview.Location = New System.Drawing.Point(417, 71)
        Me.pctPreview.Name = "pctPreview"
        Me.pctPreview.Size = New System.Drawing.Size(160, 90)
        Me.pctPreview.TabIndex = 2
        Me.pctPreview.Text = "UiRenderTarget1"
        '
        'pLayers
        '
        Me.pLayers.BackColor = System.Drawing.Color.Black
        Me.pLayers.Controls.Add(Me.pObjectsHolder)
        Me.pLayers.Controls.Add(Me.pLayersToolbar)
        Me.pLayers.Dock = System.Windows.Forms.DockStyle.Right
        Me.pLayers.Location = New System.Drawing.Point(1046, 118)
        Me.pLayers.Name = "pLayers"
        Me.pLayers.Size = New System.Drawing.Size(231, 493)
        Me.pLayers.TabIndex = 4
        '
        'pObjectsHolder
        '
        Me.pObjectsHolder.AutoScroll = True
        Me.pObjectsHolder.Controls.Add(Me.oObjects)
        Me.pObjectsHolder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pObjectsHolder.Location = New System.Drawing.Point(0, 30)
        Me.pObjectsHolder.Name = "pObjectsHolder"
        Me.pObjectsHolder.Size = New System.Drawing.Size(231, 463)
        Me.pObjectsHolder.TabIndex = 2
        '
        'oObjects
        '
        Me.oObjects.AllowDrop = True
        Me.oObjects.Composition = Nothing
        Me.oObjects.Dock = System.Windows.Forms.DockStyle.Top
        Me.oObjects.Location = New System.Drawing.Point(0, 0)
        Me.oObjects.Name = "oObjects"
        Me.oObjects.Size = New System.Drawing.Size(231, 137)
        Me.oObjects.TabIndex = 0
        Me.oObjects.Text = "UiLayers1"
        '
        'pLayersToolbar
        '
        Me.pLayersToolbar.Controls.Add(Me.cmdPlayInOutTransitions)
        Me.pLayersToolbar.Controls.Add(Me.cmdPlayTransitions)
        Me.pLayersToolbar.Controls.Add(Me.cmdDeleteObject)
        Me.pLayersToolbar.Controls.Add(Me.cmdAddObject)
        Me.pLayersToolbar.Dock = System.Windows.Forms.DockStyle.Top
        Me.pLayersToolbar.Location = New System.Drawing.Point(0, 0)
        Me.pLayersToolbar.Name = "pLayersToolbar"
        Me.pLayersToolbar.Size = New System.Drawing.Size(231, 30)
        Me.pLayersToolbar.TabIndex = 1
        '
        'cmdPlayInOutTransitions
        '
        Me.cmdPlayInOutTransitions.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdPlayInOutTransitions.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(86, Byte), Integer))
        Me.cmdPlayInOutTransitions.ExtraText = Nothing
        Me.cmdPlayInOutTransitions.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.cmdPlayInOutTransitions.FlatAppearance.BorderSize = 0
        Me.cmdPlayInOutTransitions.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.cmdPlayInOutTransitions.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.cmdPlayInOutTransitions.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdPlayInOutTransitions.ForeColor = System.Drawing.Color.White
        Me.cmdPlayInOutTransitions.Image = My.Resources.Resources.InOut32
        Me.cmdPlayInOutTransitions.Location = New System.Drawing.Point(194, 3)
        Me.cmdPlayInOutTransitions.Name = "cmdPlayInOutTransitions"
        Me.cmdPlayInOutTransitions.PaletteMode = GraphicsUI.PaletteModes.UseBack
        Me.cmdPlayInOutTransitions.Size = New System.Drawing.Size(33, 24)
        Me.cmdPlayInOutTransitions.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.cmdPlayInOutTransitions, "Play TransitionIn/Out")
        Me.cmdPlayInOutTransitions.UseVisualStyleBackColor = True
        '
        'cmdPlayTransitions
        '
        Me.cmdPlayTransitions.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdPlayTransitions.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(86, Byte), Integer))
        Me.cmdPlayTransitions.ExtraText = Nothing
        Me.cmdPlayTransitions.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.cmdPlayTransitions.FlatAppearance.BorderSize = 0
        Me.cmdPlayTransitions.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.cmdPlayTransitions.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.cmdPlayTransitions.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdPlayTransitions.ForeColor = System.Drawing.Color.White
        Me.cmdPlayTransitions.Image = My.Resources.Resources.Play32
        Me.cmdPlayTransitions.Location = New System.Drawing.Point(155, 3)
        Me.cmdPlayTransitions.Name = "cmdPlayTransitions"
        Me.cmdPlayTransitions.PaletteMode = GraphicsUI.PaletteModes.UseBack
        Me.cmdPlayTransitions.Size = New System.Drawing.Size(33, 24)
        Me.cmdPlayTransitions.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.cmdPlayTransitions, "Play TransitionIn")
        Me.cmdPlayTransitions.UseVisualStyleBackColor = True
        '
        'cmdDeleteObject
        '
        Me.cmdDeleteObject.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(86, Byte), Integer))
        Me.cmdDeleteObject.ExtraText = Nothing
        Me.cmdDeleteObject.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.cmdDeleteObject.FlatAppearance.BorderSize = 0
        Me.cmdDeleteObject.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.cmdDeleteObject.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.cmdDeleteObject.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdDeleteObject.ForeColor = System.Drawing.Color.White
        Me.cmdDeleteObject.Image = My.Resources.Resources.minus
        Me.cmdDeleteObject.Location = New System.Drawing.Point(34, 3)
        Me.cmdDeleteObject.Name = "cmdDeleteObject"
        Me.cmdDeleteObject.PaletteMode = GraphicsUI.PaletteModes.UseBack
        Me.cmdDeleteObject.Size = New System.Drawing.Size(24, 24)
        Me.cmdDeleteObject.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.cmdDeleteObject, "Delete Selected Layer")
        Me.cmdDeleteObject.UseVisualStyleBackColor = True
        '
        'cmdAddObject
        '
        Me.cmdAddObject.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(86, Byte), Integer))
        Me.cmdAddObject.ExtraText = Nothing
        Me.cmdAddObject.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.cmdAddObject.FlatAppearance.BorderSize = 0
        Me.cmdAddObject.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.cmdAddObject.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.cmdAddObject.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAddObject.ForeColor = System.Drawing.Color.White
        Me.cmdAddObject.Image = My.Resources.Resources.plus
        Me.cmdAddObject.Location = New System.Drawing.Point(4, 3)
        Me.cmdAddObject.Name = "cmdAddObject"
        Me.cmdAddObject.PaletteMode = GraphicsUI.PaletteModes.UseBack
        Me.cmdAddObject.Size = New System.Drawing.Size(24, 24)
        Me.cmdAddObject.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.cmdAddObject, "Add New Layer")
        Me.cmdAddObject.UseVisualStyleBackColor = True
        '
        'pTools
        '
        Me.pTools.BackColor = System.Drawing.Color.Black
        Me.pTools.Controls.Add(Me.tControls)
        Me.pTools.Dock = System.Windows.Forms.DockStyle.Left
        Me.pTools.Location = New System.Drawing.Point(0, 118)
        Me.pTools.Name = "pTools"
        Me.pTools.Size = New System.Drawing.Size(38, 493)
        Me.pTools.TabIndex = 5
        '
        'tControls
        '
        Me.tControls.BackColor = System.Drawing.Color.Black
        Me.tControls.Dock = System.Windows.Forms.DockStyle.Left
        Me.tControls.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tControls.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.tControls.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolCursor, Me.toolText, Me.toolRectangle, Me.toolEllipse, Me.toolTriangle, Me.toolRightTriangle, Me.toolImage, Me.toolText3D, Me.toolTicker, Me.toolQRCode})
        Me.tControls.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow
        Me.tControls.Location = New System.Drawing.Point(0, 0)
        Me.tControls.Name = "tControls"
        Me.tControls.Size = New System.Drawing.Size(37, 493)
        Me.tControls.TabIndex = 0
        Me.tControls.Text = "ToolStrip1"
        '
        'toolCursor
        '
        Me.toolCursor.Checked = True
        Me.toolCursor.CheckState = System.Windows.Forms.CheckState.Checked
        Me.toolCursor.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.toolCursor.Image = My.Resources.Resources.toolarrow32
        Me.toolCursor.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolCursor.Name = "toolCursor"
        Me.toolCursor.Size = New System.Drawing.Size(34, 36)
        '
        'toolText
        '
        Me.toolText.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.toolText.Image = My.Resources.Resources.text32
        Me.toolText.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolText.Name = "toolText"
        Me.toolText.Size = New System.Drawing.Size(34, 36)
        Me.toolText.Text = "TextBlock"
        '
        'toolRectangle
        '
        Me.toolRectangle.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.toolRectangle.Image = My.Resources.Resources.rectangle32
        Me.toolRectangle.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolRectangle.Name = "toolRectangle"
        Me.toolRectangle.Size = New System.Drawing.Size(34, 36)
        Me.toolRectangle.Text = "Rectangle"
        '
        'toolEllipse
        '
        Me.toolEllipse.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.toolEllipse.Image = My.Resources.Resources.ellipse32
        Me.toolEllipse.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolEllipse.Name = "toolEllipse"
        Me.toolEllipse.Size = New System.Drawing.Size(34, 36)
        Me.toolEllipse.Text = "Ellipse"
        '
        'toolTriangle
        '
        Me.toolTriangle.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.toolTriangle.Image = My.Resources.Resources.triangle32
        Me.toolTriangle.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolTriangle.Name = "toolTriangle"
        Me.toolTriangle.Size = New System.Drawing.Size(34, 36)
        Me.toolTriangle.Text = "Triangle"
        '
        'toolRightTriangle
        '
        Me.toolRightTriangle.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.toolRightTriangle.Image = My.Resources.Resources.righttriangle32
        Me.toolRightTriangle.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolRightTriangle.Name = "toolRightTriangle"
        Me.toolRightTriangle.Size = New System.Drawing.Size(34, 36)
        Me.toolRightTriangle.Text = "RightTriangle"
        '
        'toolImage
        '
        Me.toolImage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.toolImage.Image = My.Resources.Resources.image32
        Me.toolImage.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolImage.Name = "toolImage"
        Me.toolImage.Size = New System.Drawing.Size(34, 36)
        Me.toolImage.Text = "Image"
        '
        'toolText3D
        '
        Me.toolText3D.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.toolText3D.Image = My.Resources.Resources.text3d32_new
        Me.toolText3D.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolText3D.Name = "toolText3D"
        Me.toolText3D.Size = New System.Drawing.Size(34, 36)
        Me.toolText3D.Text = "Text3D"
        '
        'toolTicker
        '
        Me.toolTicker.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.toolTicker.Image = My.Resources.Resources.ticker32
        Me.toolTicker.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolTicker.Name = "toolTicker"
        Me.toolTicker.Size = New System.Drawing.Size(34, 36)
        Me.toolTicker.Text = "Ticker"
        '
        'toolQRCode
        '
        Me.toolQRCode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.toolQRCode.Image = My.Resources.Resources.qrcode32
        Me.toolQRCode.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolQRCode.Name = "toolQRCode"
        Me.toolQRCode.Size = New System.Drawing.Size(34, 36)
        Me.toolQRCode.Text = "QRCode"
        Me.toolQRCode.ToolTipText = "QRCode"
        '
        'rMenu
        '
        Me.rMenu.ApplicationMenuHolder = Me.rAppMenu
        Me.rMenu.AutoSizeElement = C1.Framework.AutoSizeElement.Width
        Me.rMenu.BottomToolBarHolder = Me.RibbonBottomToolBar1
        Me.rMenu.ConfigToolBarHolder = Me.RibbonConfigToolBar1
        Me.rMenu.Location = New System.Drawing.Point(0, 0)
        Me.rMenu.Name = "rMenu"
        Me.rMenu.QatHolder = Me.RibbonQat1
        Me.rMenu.Size = New System.Drawing.Size(1277, 118)
        Me.rMenu.Tabs.Add(Me.rHome)
        Me.rMenu.Tabs.Add(Me.tStyles)
        Me.rMenu.Tabs.Add(Me.rFormat)
        Me.rMenu.Tabs.Add(Me.rEffects)
        Me.rMenu.Tabs.Add(Me.rStoryboards)
        Me.rMenu.Tabs.Add(Me.tData)
        Me.rMenu.TopToolBarHolder = Me.RibbonTopToolBar1
        Me.rMenu.VisualStyle = C1.Win.C1Ribbon.VisualStyle.Custom
        '
        'rAppMenu
        '
        Me.rAppMenu.LeftPaneItems.Add(Me.cmdNew)
        Me.rAppMenu.LeftPaneItems.Add(Me.cmdOpen)
        Me.rAppMenu.LeftPaneItems.Add(Me.cmdSave)
        Me.rAppMenu.LeftPaneItems.Add(Me.cmdSaveAs)
        Me.rAppMenu.LeftPaneItems.Add(Me.RibbonSeparator1)
        Me.rAppMenu.LeftPaneItems.Add(Me.cmdImportPSD)
        Me.rAppMenu.LeftPaneItems.Add(Me.cmdExportPNG)
        Me.rAppMenu.LeftPaneItems.Add(Me.cmdResize)
        Me.rAppMenu.Name = "rAppMenu"
        Me.rAppMenu.RightPaneItems.Add(Me.lstRecent)
        Me.rAppMenu.Text = "File"
        '
        'cmdNew
        '
        Me.cmdNew.LargeImage = CType(resources.GetObject("cmdNew.LargeImage"), System.Drawing.Image)
        Me.cmdNew.Name = "cmdNew"
        Me.cmdNew.Text = "New"
        '
        'cmdOpen
        '
        Me.cmdOpen.LargeImage = CType(resources.GetObject("cmdOpen.LargeImage"), System.Drawing.Image)
        Me.cmdOpen.Name = "cmdOpen"
        Me.cmdOpen.Text = "Open"
        '
        'cmdSave
        '
        Me.cmdSave.LargeImage = CType(resources.GetObject("cmdSave.LargeImage"), System.Drawing.Image)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Text = "Save"
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.LargeImage = CType(resources.GetObject("cmdSaveAs.LargeImage"), System.Drawing.Image)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.Text = "Save As"
        '
        'RibbonSeparator1
        '
        Me.RibbonSeparator1.Name = "RibbonSeparator1"
        '
        'cmdImportPSD
        '
        Me.cmdImportPSD.LargeImage = CType(resources.GetObject("cmdImportPSD.LargeImage"), System.Drawing.Image)
        Me.cmdImportPSD.Name = "cmdImportPSD"
        Me.cmdImportPSD.Text = "Import PSD"
        '
        'cmdExportPNG
        '
        Me.cmdExportPNG.LargeImage = CType(resources.GetObject("cmdExportPNG.LargeImage"), System.Drawing.Image)
        Me.cmdExportPNG.Name = "cmdExportPNG"
        Me.cmdExportPNG.Text = "Export PNG"
        '
        'cmdResize
        '
        Me.cmdResize.LargeImage = CType(resources.GetObject("cmdResize.LargeImage"), System.Drawing.Image)
        Me.cmdResize.Name = "cmdResize"
        Me.cmdResize.Text = "Resize"
        '
        'lstRecent
        '
        Me.lstRecent.Name = "lstRecent"
        '
        'RibbonBottomToolBar1
        '
        Me.RibbonBottomToolBar1.Name = "RibbonBottomToolBar1"
        Me.RibbonBottomToolBar1.Visible = False
        '
        'RibbonConfigToolBar1
        '
        Me.RibbonConfigToolBar1.Items.Add(Me.cmdLog)
        Me.RibbonConfigToolBar1.Items.Add(Me.cmdHelp)
        Me.RibbonConfigToolBar1.Items.Add(Me.RibbonSeparator4)
        Me.RibbonConfigToolBar1.Items.Add(Me.cmdCutSmall)
        Me.RibbonConfigToolBar1.Items.Add(Me.cmdCopySmall)
        Me.RibbonConfigToolBar1.Items.Add(Me.cmdPasteSmall)
        Me.RibbonConfigToolBar1.Items.Add(Me.RibbonSeparator3)
        Me.RibbonConfigToolBar1.Items.Add(Me.cmdUndoSmall)
        Me.RibbonConfigToolBar1.Items.Add(Me.cmdRedoSmall)
        Me.RibbonConfigToolBar1.Name = "RibbonConfigToolBar1"
        '
        'cmdLog
        '
        Me.cmdLog.Name = "cmdLog"
        Me.cmdLog.SmallImage = CType(resources.GetObject("cmdLog.SmallImage"), System.Drawing.Image)
        Me.cmdLog.Text = "Log"
        '
        'cmdHelp
        '
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.SmallImage = CType(resources.GetObject("cmdHelp.SmallImage"), System.Drawing.Image)
        Me.cmdHelp.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.LargeImageOnly
        Me.cmdHelp.Text = "Help"
        '
        'RibbonSeparator4
        '
        Me.RibbonSeparator4.Name = "RibbonSeparator4"
        '
        'cmdCutSmall
        '
        Me.cmdCutSmall.Name = "cmdCutSmall"
        Me.cmdCutSmall.SmallImage = CType(resources.GetObject("cmdCutSmall.SmallImage"), System.Drawing.Image)
        '
        'cmdCopySmall
        '
        Me.cmdCopySmall.Name = "cmdCopySmall"
        Me.cmdCopySmall.SmallImage = CType(resources.GetObject("cmdCopySmall.SmallImage"), System.Drawing.Image)
        '
        'cmdPasteSmall
        '
        Me.cmdPasteSmall.Name = "cmdPasteSmall"
        Me.cmdPasteSmall.SmallImage = CType(resources.GetObject("cmdPasteSmall.SmallImage"), System.Drawing.Image)
        '
        'RibbonSeparator3
        '
        Me.RibbonSeparator3.Name = "RibbonSeparator3"
        '
        'cmdUndoSmall
        '
        Me.cmdUndoSmall.Name = "cmdUndoSmall"
        Me.cmdUndoSmall.SmallImage = CType(resources.GetObject("cmdUndoSmall.SmallImage"), System.Drawing.Image)
        Me.cmdUndoSmall.ToolTip = "Undo"
        '
        'cmdRedoSmall
        '
        Me.cmdRedoSmall.Name = "cmdRedoSmall"
        Me.cmdRedoSmall.SmallImage = CType(resources.GetObject("cmdRedoSmall.SmallImage"), System.Drawing.Image)
        Me.cmdRedoSmall.ToolTip = "Redo"
        '
        'RibbonQat1
        '
        Me.RibbonQat1.BelowRibbon = True
        Me.RibbonQat1.Name = "RibbonQat1"
        Me.RibbonQat1.Visible = False
        '
        'rHome
        '
        Me.rHome.Groups.Add(Me.gUndo)
        Me.rHome.Groups.Add(Me.gClipboard)
        Me.rHome.Groups.Add(Me.gFont)
        Me.rHome.Groups.Add(Me.gText)
        Me.rHome.Groups.Add(Me.gFillBrush)
        Me.rHome.Groups.Add(Me.gStrokeBrush)
        Me.rHome.Groups.Add(Me.gImage)
        Me.rHome.Groups.Add(Me.gArrange)
        Me.rHome.Groups.Add(Me.gTest)
        Me.rHome.Name = "rHome"
        Me.rHome.Text = "Home"
        '
        'gUndo
        '
        Me.gUndo.Items.Add(Me.cmdUndoBig)
        Me.gUndo.Items.Add(Me.cmdRedoBig)
        Me.gUndo.Name = "gUndo"
        Me.gUndo.Text = "Undo"
        '
        'cmdUndoBig
        '
        Me.cmdUndoBig.LargeImage = CType(resources.GetObject("cmdUndoBig.LargeImage"), System.Drawing.Image)
        Me.cmdUndoBig.Name = "cmdUndoBig"
        Me.cmdUndoBig.SmallImage = CType(resources.GetObject("cmdUndoBig.SmallImage"), System.Drawing.Image)
        Me.cmdUndoBig.TextImageRelation = C1.Win.C1Ribbon.TextImageRelation.ImageAboveText
        Me.cmdUndoBig.ToolTip = "Undo"
        '
        'cmdRedoBig
        '
        Me.cmdRedoBig.LargeImage = CType(resources.GetObject("cmdRedoBig.LargeImage"), System.Drawing.Image)
        Me.cmdRedoBig.Name = "cmdRedoBig"
        Me.cmdRedoBig.SmallImage = CType(resources.GetObject("cmdRedoBig.SmallImage"), System.Drawing.Image)
        Me.cmdRedoBig.TextImageRelation = C1.Win.C1Ribbon.TextImageRelation.ImageAboveText
        Me.cmdRedoBig.ToolTip = "Redo"
        '
        'gClipboard
        '
        Me.gClipboard.Items.Add(Me.cmdCut)
        Me.gClipboard.Items.Add(Me.cmdCopy)
        Me.gClipboard.Items.Add(Me.cmdPaste)
        Me.gClipboard.Name = "gClipboard"
        Me.gClipboard.Text = "Clipboard"
        '
        'cmdCut
        '
        Me.cmdCut.LargeImage = CType(resources.GetObject("cmdCut.LargeImage"), System.Drawing.Image)
        Me.cmdCut.Name = "cmdCut"
        Me.cmdCut.SmallImage = CType(resources.GetObject("cmdCut.SmallImage"), System.Drawing.Image)
        Me.cmdCut.Text = "Cut"
        Me.cmdCut.TextImageRelation = C1.Win.C1Ribbon.TextImageRelation.ImageAboveText
        '
        'cmdCopy
        '
        Me.cmdCopy.LargeImage = CType(resources.GetObject("cmdCopy.LargeImage"), System.Drawing.Image)
        Me.cmdCopy.Name = "cmdCopy"
        Me.cmdCopy.SmallImage = CType(resources.GetObject("cmdCopy.SmallImage"), System.Drawing.Image)
        Me.cmdCopy.Text = "Copy"
        Me.cmdCopy.TextImageRelation = C1.Win.C1Ribbon.TextImageRelation.ImageAboveText
        '
        'cmdPaste
        '
        Me.cmdPaste.LargeImage = CType(resources.GetObject("cmdPaste.LargeImage"), System.Drawing.Image)
        Me.cmdPaste.Name = "cmdPaste"
        Me.cmdPaste.SmallImage = CType(resources.GetObject("cmdPaste.SmallImage"), System.Drawing.Image)
        Me.cmdPaste.Text = "Paste"
        Me.cmdPaste.TextImageRelation = C1.Win.C1Ribbon.TextImageRelation.ImageAboveText
        '
        'gFont
        '
        Me.gFont.Items.Add(Me.rtFont)
        Me.gFont.Items.Add(Me.rtFontStyle)
        Me.gFont.Name = "gFont"
        Me.gFont.Text = "Font"
        '
        'rtFont
        '
        Me.rtFont.Items.Add(Me.cboRFontName)
        Me.rtFont.Items.Add(Me.cboRFontSize)
        Me.rtFont.Name = "rtFont"
        '
        'cboRFontName
        '
        Me.cboRFontName.BackColor = System.Drawing.SystemColors.Window
        Me.cboRFontName.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboRFontName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboRFontName.Name = "cboRFontName"
        Me.cboRFontName.Width = 150
        '
        'cboRFontSize
        '
        Me.cboRFontSize.BackColor = System.Drawing.SystemColors.Window
        Me.cboRFontSize.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboRFontSize.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboRFontSize.Name = "cboRFontSize"
        Me.cboRFontSize.Width = 50
        '
        'rtFontStyle
        '
        Me.rtFontStyle.Items.Add(Me.cboFontWeight)
        Me.rtFontStyle.Items.Add(Me.cmdItalic)
        Me.rtFontStyle.Items.Add(Me.cmdUnderline)
        Me.rtFontStyle.Items.Add(Me.cmdStrikethrough)
        Me.rtFontStyle.Items.Add(Me.cmdUppercase)
        Me.rtFontStyle.Items.Add(Me.cmdRTL)
        Me.rtFontStyle.Name = "rtFontStyle"
        '
        'cboFontWeight
        '
        Me.cboFontWeight.DropDownStyle = C1.Win.C1Ribbon.RibbonComboBoxStyle.DropDownList
        Me.cboFontWeight.Name = "cboFontWeight"
        Me.cboFontWeight.TextAreaWidth = 60
        '
        'cmdItalic
        '
        Me.cmdItalic.Name = "cmdItalic"
        Me.cmdItalic.SmallImage = CType(resources.GetObject("cmdItalic.SmallImage"), System.Drawing.Image)
        '
        'cmdUnderline
        '
        Me.cmdUnderline.Name = "cmdUnderline"
        Me.cmdUnderline.SmallImage = CType(resources.GetObject("cmdUnderline.SmallImage"), System.Drawing.Image)
        '
        'cmdStrikethrough
        '
        Me.cmdStrikethrough.Name = "cmdStrikethrough"
        Me.cmdStrikethrough.SmallImage = CType(resources.GetObject("cmdStrikethrough.SmallImage"), System.Drawing.Image)
        '
        'cmdUppercase
        '
        Me.cmdUppercase.Name = "cmdUppercase"
        Me.cmdUppercase.SmallImage = CType(resources.GetObject("cmdUppercase.SmallImage"), System.Drawing.Image)
        Me.cmdUppercase.ToolTip = "Format text as all Uppercase"
        '
        'cmdRTL
        '
        Me.cmdRTL.Name = "cmdRTL"
        Me.cmdRTL.SmallImage = My.Resources.Resources.rtl16
        Me.cmdRTL.ToolTip = "Toggle Right To Left Text"
        '
        'gText
        '
        Me.gText.Items.Add(Me.tblTextHAlign)
        Me.gText.Items.Add(Me.tblTextValign)
        Me.gText.Name = "gText"
        Me.gText.Text = "Text"
        '
        'tblTextHAlign
        '
        Me.tblTextHAlign.Items.Add(Me.cmdTextLeft)
        Me.tblTextHAlign.Items.Add(Me.cmdTextCenter)
        Me.tblTextHAlign.Items.Add(Me.cmdTextRight)
        Me.tblTextHAlign.Items.Add(Me.cmdTextJustify)
        Me.tblTextHAlign.Name = "tblTextHAlign"
        '
        'cmdTextLeft
        '
        Me.cmdTextLeft.CanDepress = False
        Me.cmdTextLeft.Name = "cmdTextLeft"
        Me.cmdTextLeft.SmallImage = CType(resources.GetObject("cmdTextLeft.SmallImage"), System.Drawing.Image)
        '
        'cmdTextCenter
        '
        Me.cmdTextCenter.CanDepress = False
        Me.cmdTextCenter.Name = "cmdTextCenter"
        Me.cmdTextCenter.SmallImage = CType(resources.GetObject("cmdTextCenter.SmallImage"), System.Drawing.Image)
        '
        'cmdTextRight
        '
        Me.cmdTextRight.CanDepress = False
        Me.cmdTextRight.Name = "cmdTextRight"
        Me.cmdTextRight.SmallImage = CType(resources.GetObject("cmdTextRight.SmallImage"), System.Drawing.Image)
        '
        'cmdTextJustify
        '
        Me.cmdTextJustify.CanDepress = False
        Me.cmdTextJustify.Name = "cmdTextJustify"
        Me.cmdTextJustify.SmallImage = CType(resources.GetObject("cmdTextJustify.SmallImage"), System.Drawing.Image)
        '
        'tblTextValign
        '
        Me.tblTextValign.Items.Add(Me.cmdTextVAlignTop)
        Me.tblTextValign.Items.Add(Me.cmdTextVAlignMiddle)
        Me.tblTextValign.Items.Add(Me.cmdTextVAlignBottom)
        Me.tblTextValign.Items.Add(Me.cmdWordWrapping)
        Me.tblTextValign.Items.Add(Me.mnuTextAutoSize)
        Me.tblTextValign.Items.Add(Me.mnuTextLetterSpacing)
        Me.tblTextValign.Items.Add(Me.mnuTextLineHeight)
        Me.tblTextValign.Name = "tblTextValign"
        '
        'cmdTextVAlignTop
        '
        Me.cmdTextVAlignTop.CanDepress = False
        Me.cmdTextVAlignTop.Name = "cmdTextVAlignTop"
        Me.cmdTextVAlignTop.SmallImage = CType(resources.GetObject("cmdTextVAlignTop.SmallImage"), System.Drawing.Image)
        '
        'cmdTextVAlignMiddle
        '
        Me.cmdTextVAlignMiddle.CanDepress = False
        Me.cmdTextVAlignMiddle.Name = "cmdTextVAlignMiddle"
        Me.cmdTextVAlignMiddle.SmallImage = CType(resources.GetObject("cmdTextVAlignMiddle.SmallImage"), System.Drawing.Image)
        '
        'cmdTextVAlignBottom
        '
        Me.cmdTextVAlignBottom.CanDepress = False
        Me.cmdTextVAlignBottom.Name = "cmdTextVAlignBottom"
        Me.cmdTextVAlignBottom.SmallImage = CType(resources.GetObject("cmdTextVAlignBottom.SmallImage"), System.Drawing.Image)
        '
        'cmdWordWrapping
        '
        Me.cmdWordWrapping.Name = "cmdWordWrapping"
        Me.cmdWordWrapping.SmallImage = CType(resources.GetObject("cmdWordWrapping.SmallImage"), System.Drawing.Image)
        Me.cmdWordWrapping.ToolTip = "Enable/disable Word Wrapping"
        '
        'mnuTextAutoSize
        '
        Me.mnuTextAutoSize.Name = "mnuTextAutoSize"
        Me.mnuTextAutoSize.SmallImage = CType(resources.GetObject("mnuTextAutoSize.SmallImage"), System.Drawing.Image)
        Me.mnuTextAutoSize.ToolTip = "Configure automatic Text Box resizing"
        '
        'mnuTextLetterSpacing
        '
        Me.mnuTextLetterSpacing.Name = "mnuTextLetterSpacing"
        Me.mnuTextLetterSpacing.SmallImage = CType(resources.GetObject("mnuTextLetterSpacing.SmallImage"), System.Drawing.Image)
        Me.mnuTextLetterSpacing.ToolTip = "Set Text Letter Spacing"
        '
        'mnuTextLineHeight
        '
        Me.mnuTextLineHeight.Name = "mnuTextLineHeight"
        Me.mnuTextLineHeight.SmallImage = CType(resources.GetObject("mnuTextLineHeight.SmallImage"), System.Drawing.Image)
        Me.mnuTextLineHeight.ToolTip = "Set Text Line Height"
        '
        'gFillBrush
        '
        Me.gFillBrush.Items.Add(Me.mnuFillBrush)
        Me.gFillBrush.Name = "gFillBrush"
        Me.gFillBrush.Text = "Fill"
        '
        'mnuFillBrush
        '
        Me.mnuFillBrush.Items.Add(Me.RibbonColorPickerItem1)
        Me.mnuFillBrush.Items.Add(Me.RibbonMenu2)
        Me.mnuFillBrush.LargeImage = CType(resources.GetObject("mnuFillBrush.LargeImage"), System.Drawing.Image)
        Me.mnuFillBrush.Name = "mnuFillBrush"
        Me.mnuFillBrush.SmallImage = My.Resources.Resources.color16b
        Me.mnuFillBrush.Text = "Color"
        Me.mnuFillBrush.ToolTip = "Edit Fill Brush"
        '
        'RibbonColorPickerItem1
        '
        Me.RibbonColorPickerItem1.ColorsPerRow = 8
        Me.RibbonColorPickerItem1.ExpandColors = True
        Me.RibbonColorPickerItem1.LargeButtons = False
        Me.RibbonColorPickerItem1.Name = "RibbonColorPickerItem1"
        Me.RibbonColorPickerItem1.OfficeColorPalette = C1.Win.C1Ribbon.OfficeColorPalette.Office2007
        '
        'RibbonMenu2
        '
        Me.RibbonMenu2.Items.Add(Me.RibbonButton1)
        Me.RibbonMenu2.Items.Add(Me.RibbonGallery1)
        Me.RibbonMenu2.Name = "RibbonMenu2"
        Me.RibbonMenu2.SmallImage = CType(resources.GetObject("RibbonMenu2.SmallImage"), System.Drawing.Image)
        Me.RibbonMenu2.Text = "Menu"
        '
        'RibbonButton1
        '
        Me.RibbonButton1.Name = "RibbonButton1"
        Me.RibbonButton1.SmallImage = CType(resources.GetObject("RibbonButton1.SmallImage"), System.Drawing.Image)
        Me.RibbonButton1.Text = "Button"
        '
        'RibbonGallery1
        '
        Me.RibbonGallery1.Items.Add(Me.RibbonGalleryItem1)
        Me.RibbonGallery1.Name = "RibbonGallery1"
        Me.RibbonGallery1.SmallImage = CType(resources.GetObject("RibbonGallery1.SmallImage"), System.Drawing.Image)
        Me.RibbonGallery1.Text = "Gallery"
        '
        'RibbonGalleryItem1
        '
        Me.RibbonGalleryItem1.Name = "RibbonGalleryItem1"
        Me.RibbonGalleryItem1.Text = "Test"
        '
        'gStrokeBrush
        '
        Me.gStrokeBrush.Items.Add(Me.cboStrokeThickness)
        Me.gStrokeBrush.Items.Add(Me.cboStrokeStyle)
        Me.gStrokeBrush.Items.Add(Me.cboStrokeCorners)
        Me.gStrokeBrush.Items.Add(Me.mnuStrokeBrush)
        Me.gStrokeBrush.Name = "gStrokeBrush"
        Me.gStrokeBrush.Text = "Stroke"
        '
        'cboStrokeThickness
        '
        Me.cboStrokeThickness.AutoCompleteMode = C1.Win.C1Ribbon.ComboBoxAutoCompleteMode.None
        Me.cboStrokeThickness.Label = "Thickness"
        Me.cboStrokeThickness.LabelWidth = 50
        Me.cboStrokeThickness.Name = "cboStrokeThickness"
        '
        'cboStrokeStyle
        '
        Me.cboStrokeStyle.DropDownStyle = C1.Win.C1Ribbon.RibbonComboBoxStyle.DropDownList
        Me.cboStrokeStyle.Label = "Style"
        Me.cboStrokeStyle.LabelWidth = 50
        Me.cboStrokeStyle.Name = "cboStrokeStyle"
        '
        'cboStrokeCorners
        '
        Me.cboStrokeCorners.DropDownStyle = C1.Win.C1Ribbon.RibbonComboBoxStyle.DropDownList
        Me.cboStrokeCorners.Label = "Corners"
        Me.cboStrokeCorners.LabelWidth = 50
        Me.cboStrokeCorners.Name = "cboStrokeCorners"
        '
        'mnuStrokeBrush
        '
        Me.mnuStrokeBrush.Items.Add(Me.RibbonColorPickerItem11)
        Me.mnuStrokeBrush.Items.Add(Me.RibbonMenu21)
        Me.mnuStrokeBrush.LargeImage = My.Resources.Resources.Stroke32
        Me.mnuStrokeBrush.Name = "mnuStrokeBrush"
        Me.mnuStrokeBrush.SmallImage = CType(resources.GetObject("mnuStrokeBrush.SmallImage"), System.Drawing.Image)
        Me.mnuStrokeBrush.Text = "Color"
        Me.mnuStrokeBrush.ToolTip = "Edit Stroke/Outline Brush"
        '
        'RibbonColorPickerItem11
        '
        Me.RibbonColorPickerItem11.ColorsPerRow = 8
        Me.RibbonColorPickerItem11.ExpandColors = True
        Me.RibbonColorPickerItem11.LargeButtons = False
        Me.RibbonColorPickerItem11.Name = "RibbonColorPickerItem11"
        Me.RibbonColorPickerItem11.OfficeColorPalette = C1.Win.C1Ribbon.OfficeColorPalette.Office2007
        '
        'RibbonMenu21
        '
        Me.RibbonMenu21.Items.Add(Me.RibbonButton11)
        Me.RibbonMenu21.Items.Add(Me.RibbonGallery11)
        Me.RibbonMenu21.Name = "RibbonMenu21"
        Me.RibbonMenu21.SmallImage = CType(resources.GetObject("RibbonMenu21.SmallImage"), System.Drawing.Image)
        Me.RibbonMenu21.Text = "Menu"
        '
        'RibbonButton11
        '
        Me.RibbonButton11.Name = "RibbonButton11"
        Me.RibbonButton11.SmallImage = CType(resources.GetObject("RibbonButton11.SmallImage"), System.Drawing.Image)
        Me.RibbonButton11.Text = "Button"
        '
        'RibbonGallery11
        '
        Me.RibbonGallery11.Items.Add(Me.RibbonGalleryItem11)
        Me.RibbonGallery11.Name = "RibbonGallery11"
        Me.RibbonGallery11.SmallImage = CType(resources.GetObject("RibbonGallery11.SmallImage"), System.Drawing.Image)
        Me.RibbonGallery11.Text = "Gallery"
        '
        'RibbonGalleryItem11
        '
        Me.RibbonGalleryItem11.Name = "RibbonGalleryItem11"
        Me.RibbonGalleryItem11.Text = "Test"
        '
        'gImage
        '
        Me.gImage.Items.Add(Me.tbImage)
        Me.gImage.Items.Add(Me.cboImageSize)
        Me.gImage.Name = "gImage"
        Me.gImage.Text = "Image"
        '
        'tbImage
        '
        Me.tbImage.Items.Add(Me.cmdImageBrowse)
        Me.tbImage.Name = "tbImage"
        '
        'cmdImageBrowse
        '
        Me.cmdImageBrowse.Name = "cmdImageBrowse"
        Me.cmdImageBrowse.SmallImage = CType(resources.GetObject("cmdImageBrowse.SmallImage"), System.Drawing.Image)
        Me.cmdImageBrowse.Text = "Browse"
        '
        'cboImageSize
        '
        Me.cboImageSize.DropDownStyle = C1.Win.C1Ribbon.RibbonComboBoxStyle.DropDownList
        Me.cboImageSize.Label = "Size Mode"
        Me.cboImageSize.Name = "cboImageSize"
        '
        'gArrange
        '
        Me.gArrange.Items.Add(Me.cmdBringForward)
        Me.gArrange.Items.Add(Me.cmdSendBackward)
        Me.gArrange.Items.Add(Me.mnuAlign)
        Me.gArrange.Items.Add(Me.RibbonToolBar1)
        Me.gArrange.Items.Add(Me.mnuDock)
        Me.gArrange.Items.Add(Me.cmdGroup)
        Me.gArrange.Name = "gArrange"
        Me.gArrange.Text = "Arrange"
        '
        'cmdBringForward
        '
        Me.cmdBringForward.LargeImage = CType(resources.GetObject("cmdBringForward.LargeImage"), System.Drawing.Image)
        Me.cmdBringForward.Name = "cmdBringForward"
        Me.cmdBringForward.SmallImage = CType(resources.GetObject("cmdBringForward.SmallImage"), System.Drawing.Image)
        Me.cmdBringForward.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.cmdBringForward.Text = "Bring Forward"
        '
        'cmdSendBackward
        '
        Me.cmdSendBackward.LargeImage = CType(resources.GetObject("cmdSendBackward.LargeImage"), System.Drawing.Image)
        Me.cmdSendBackward.Name = "cmdSendBackward"
        Me.cmdSendBackward.SmallImage = CType(resources.GetObject("cmdSendBackward.SmallImage"), System.Drawing.Image)
        Me.cmdSendBackward.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.cmdSendBackward.Text = "Send Backward"
        '
        'mnuAlign
        '
        Me.mnuAlign.Items.Add(Me.cmdAlignLeft)
        Me.mnuAlign.Items.Add(Me.cmdAlignCenter)
        Me.mnuAlign.Items.Add(Me.cmdAlignRight)
        Me.mnuAlign.Items.Add(Me.sepAlign)
        Me.mnuAlign.Items.Add(Me.cmdAlignTop)
        Me.mnuAlign.Items.Add(Me.cmdAlignMiddle)
        Me.mnuAlign.Items.Add(Me.cmdAlignBottom)
        Me.mnuAlign.LargeImage = CType(resources.GetObject("mnuAlign.LargeImage"), System.Drawing.Image)
        Me.mnuAlign.Name = "mnuAlign"
        Me.mnuAlign.SmallImage = CType(resources.GetObject("mnuAlign.SmallImage"), System.Drawing.Image)
        Me.mnuAlign.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.mnuAlign.Text = "Align"
        '
        'cmdAlignLeft
        '
        Me.cmdAlignLeft.Name = "cmdAlignLeft"
        Me.cmdAlignLeft.SmallImage = CType(resources.GetObject("cmdAlignLeft.SmallImage"), System.Drawing.Image)
        Me.cmdAlignLeft.Text = "Align Left"
        '
        'cmdAlignCenter
        '
        Me.cmdAlignCenter.Name = "cmdAlignCenter"
        Me.cmdAlignCenter.SmallImage = CType(resources.GetObject("cmdAlignCenter.SmallImage"), System.Drawing.Image)
        Me.cmdAlignCenter.Text = "Align Center"
        '
        'cmdAlignRight
        '
        Me.cmdAlignRight.Name = "cmdAlignRight"
        Me.cmdAlignRight.SmallImage = CType(resources.GetObject("cmdAlignRight.SmallImage"), System.Drawing.Image)
        Me.cmdAlignRight.Text = "Align Right"
        '
        'sepAlign
        '
        Me.sepAlign.Name = "sepAlign"
        '
        'cmdAlignTop
        '
        Me.cmdAlignTop.Name = "cmdAlignTop"
        Me.cmdAlignTop.SmallImage = CType(resources.GetObject("cmdAlignTop.SmallImage"), System.Drawing.Image)
        Me.cmdAlignTop.Text = "Align Top"
        '
        'cmdAlignMiddle
        '
        Me.cmdAlignMiddle.Name = "cmdAlignMiddle"
        Me.cmdAlignMiddle.SmallImage = CType(resources.GetObject("cmdAlignMiddle.SmallImage"), System.Drawing.Image)
        Me.cmdAlignMiddle.Text = "Align Middle"
        '
        'cmdAlignBottom
        '
        Me.cmdAlignBottom.Name = "cmdAlignBottom"
        Me.cmdAlignBottom.SmallImage = CType(resources.GetObject("cmdAlignBottom.SmallImage"), System.Drawing.Image)
        Me.cmdAlignBottom.Text = "Align Bottom"
        '
        'RibbonToolBar1
        '
        Me.RibbonToolBar1.Name = "RibbonToolBar1"
        '
        'mnuDock
        '
        Me.mnuDock.Items.Add(Me.cmdDockTop)
        Me.mnuDock.Items.Add(Me.cmdDockFill)
        Me.mnuDock.Items.Add(Me.cmdDockLeft)
        Me.mnuDock.Items.Add(Me.cmdDockRight)
        Me.mnuDock.Items.Add(Me.cmdDockBottom)
        Me.mnuDock.LargeImage = CType(resources.GetObject("mnuDock.LargeImage"), System.Drawing.Image)
        Me.mnuDock.Name = "mnuDock"
        Me.mnuDock.SmallImage = CType(resources.GetObject("mnuDock.SmallImage"), System.Drawing.Image)
        Me.mnuDock.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.mnuDock.Text = "Dock"
        '
        'cmdDockTop
        '
        Me.cmdDockTop.Name = "cmdDockTop"
        Me.cmdDockTop.SmallImage = CType(resources.GetObject("cmdDockTop.SmallImage"), System.Drawing.Image)
        Me.cmdDockTop.Text = "Top"
        '
        'cmdDockFill
        '
        Me.cmdDockFill.Name = "cmdDockFill"
        Me.cmdDockFill.SmallImage = CType(resources.GetObject("cmdDockFill.SmallImage"), System.Drawing.Image)
        Me.cmdDockFill.Text = "Fill"
        '
        'cmdDockLeft
        '
        Me.cmdDockLeft.Name = "cmdDockLeft"
        Me.cmdDockLeft.SmallImage = CType(resources.GetObject("cmdDockLeft.SmallImage"), System.Drawing.Image)
        Me.cmdDockLeft.Text = "Left"
        '
        'cmdDockRight
        '
        Me.cmdDockRight.Name = "cmdDockRight"
        Me.cmdDockRight.SmallImage = CType(resources.GetObject("cmdDockRight.SmallImage"), System.Drawing.Image)
        Me.cmdDockRight.Text = "Right"
        '
        'cmdDockBottom
        '
        Me.cmdDockBottom.Name = "cmdDockBottom"
        Me.cmdDockBottom.SmallImage = CType(resources.GetObject("cmdDockBottom.SmallImage"), System.Drawing.Image)
        Me.cmdDockBottom.Text = "Bottom"
        '
        'cmdGroup
        '
        Me.cmdGroup.LargeImage = CType(resources.GetObject("cmdGroup.LargeImage"), System.Drawing.Image)
        Me.cmdGroup.Name = "cmdGroup"
        Me.cmdGroup.SmallImage = CType(resources.GetObject("cmdGroup.SmallImage"), System.Drawing.Image)
        Me.cmdGroup.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.cmdGroup.Text = "Create Group Layer"
        Me.cmdGroup.ToolTip = "Wraps selected objects into a new Layer"
        '
        'gTest
        '
        Me.gTest.Items.Add(Me.cmdTest)
        Me.gTest.Items.Add(Me.cmdTest2)
        Me.gTest.Name = "gTest"
        Me.gTest.Text = "Group"
        Me.gTest.Visible = False
        '
        'cmdTest
        '
        Me.cmdTest.Name = "cmdTest"
        Me.cmdTest.SmallImage = CType(resources.GetObject("cmdTest.SmallImage"), System.Drawing.Image)
        Me.cmdTest.Text = "Test1"
        '
        'cmdTest2
        '
        Me.cmdTest2.Name = "cmdTest2"
        Me.cmdTest2.SmallImage = CType(resources.GetObject("cmdTest2.SmallImage"), System.Drawing.Image)
        Me.cmdTest2.Text = "Test2"
        '
        'tStyles
        '
        Me.tStyles.Groups.Add(Me.gStyleOptions)
        Me.tStyles.Groups.Add(Me.gStyles)
        Me.tStyles.Name = "tStyles"
        Me.tStyles.Text = "Styles"
        '
        'gStyleOptions
        '
        Me.gStyleOptions.Items.Add(Me.mnuStyleSets)
        Me.gStyleOptions.Name = "gStyleOptions"
        '
        'mnuStyleSets
        '
        Me.mnuStyleSets.LargeImage = CType(resources.GetObject("mnuStyleSets.LargeImage"), System.Drawing.Image)
        Me.mnuStyleSets.Name = "mnuStyleSets"
        Me.mnuStyleSets.SmallImage = CType(resources.GetObject("mnuStyleSets.SmallImage"), System.Drawing.Image)
        Me.mnuStyleSets.Text = "Basic"
        '
        'gStyles
        '
        Me.gStyles.Items.Add(Me.galStyles)
        Me.gStyles.Name = "gStyles"
        '
        'galStyles
        '
        Me.galStyles.Name = "galStyles"
        Me.galStyles.SmallImage = CType(resources.GetObject("galStyles.SmallImage"), System.Drawing.Image)
        Me.galStyles.Text = "Gallery"
        Me.galStyles.VisibleItems = 8
        '
        'rFormat
        '
        Me.rFormat.Groups.Add(Me.gLocation)
        Me.rFormat.Groups.Add(Me.gRotate)
        Me.rFormat.Groups.Add(Me.gDimensions)
        Me.rFormat.Groups.Add(Me.gRadius)
        Me.rFormat.Groups.Add(Me.gGeometry)
        Me.rFormat.Groups.Add(Me.gTicker)
        Me.rFormat.Groups.Add(Me.gBounding)
        Me.rFormat.Groups.Add(Me.gAdvanced)
        Me.rFormat.Groups.Add(Me.gAnchor)
        Me.rFormat.Name = "rFormat"
        Me.rFormat.Text = "Format"
        '
        'gLocation
        '
        Me.gLocation.Items.Add(Me.txtLocationX)
        Me.gLocation.Items.Add(Me.txtLocationY)
        Me.gLocation.Items.Add(Me.txtLocationZ)
        Me.gLocation.Name = "gLocation"
        Me.gLocation.Text = "Location"
        '
        'txtLocationX
        '
        Me.txtLocationX.BackColor = System.Drawing.Color.Transparent
        Me.txtLocationX.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLocationX.Name = "txtLocationX"
        Me.txtLocationX.Text = "X"
        Me.txtLocationX.Width = 80
        '
        'txtLocationY
        '
        Me.txtLocationY.BackColor = System.Drawing.Color.Transparent
        Me.txtLocationY.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLocationY.Name = "txtLocationY"
        Me.txtLocationY.Text = "Y"
        Me.txtLocationY.Width = 80
        '
        'txtLocationZ
        '
        Me.txtLocationZ.BackColor = System.Drawing.Color.Transparent
        Me.txtLocationZ.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLocationZ.Name = "txtLocationZ"
        Me.txtLocationZ.Text = "Z"
        Me.txtLocationZ.Width = 80
        '
        'gRotate
        '
        Me.gRotate.Items.Add(Me.txtRotateX)
        Me.gRotate.Items.Add(Me.txtRotateY)
        Me.gRotate.Items.Add(Me.txtRotateZ)
        Me.gRotate.Name = "gRotate"
        Me.gRotate.Text = "Rotate"
        '
        'txtRotateX
        '
        Me.txtRotateX.BackColor = System.Drawing.Color.Transparent
        Me.txtRotateX.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRotateX.Name = "txtRotateX"
        Me.txtRotateX.Text = "X"
        Me.txtRotateX.Width = 80
        '
        'txtRotateY
        '
        Me.txtRotateY.BackColor = System.Drawing.Color.Transparent
        Me.txtRotateY.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRotateY.Name = "txtRotateY"
        Me.txtRotateY.Text = "Y"
        Me.txtRotateY.Width = 80
        '
        'txtRotateZ
        '
        Me.txtRotateZ.BackColor = System.Drawing.Color.Transparent
        Me.txtRotateZ.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRotateZ.Name = "txtRotateZ"
        Me.txtRotateZ.Text = "Z"
        Me.txtRotateZ.Width = 80
        '
        'gDimensions
        '
        Me.gDimensions.Items.Add(Me.txtDimensionsWidth)
        Me.gDimensions.Items.Add(Me.txtDimensionsHeight)
        Me.gDimensions.Items.Add(Me.txtDimensionsDepth)
        Me.gDimensions.Name = "gDimensions"
        Me.gDimensions.Text = "Dimensions"
        '
        'txtDimensionsWidth
        '
        Me.txtDimensionsWidth.BackColor = System.Drawing.Color.Transparent
        Me.txtDimensionsWidth.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDimensionsWidth.Name = "txtDimensionsWidth"
        Me.txtDimensionsWidth.Text = "Width"
        Me.txtDimensionsWidth.Width = 100
        '
        'txtDimensionsHeight
        '
        Me.txtDimensionsHeight.BackColor = System.Drawing.Color.Transparent
        Me.txtDimensionsHeight.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDimensionsHeight.Name = "txtDimensionsHeight"
        Me.txtDimensionsHeight.Text = "Height"
        Me.txtDimensionsHeight.Width = 100
        '
        'txtDimensionsDepth
        '
        Me.txtDimensionsDepth.BackColor = System.Drawing.Color.Transparent
        Me.txtDimensionsDepth.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDimensionsDepth.Name = "txtDimensionsDepth"
        Me.txtDimensionsDepth.Text = "Depth"
        Me.txtDimensionsDepth.Width = 100
        '
        'gRadius
        '
        Me.gRadius.Items.Add(Me.txtRadiusX)
        Me.gRadius.Items.Add(Me.txtRadiusY)
        Me.gRadius.Items.Add(Me.cmdRadiusReset)
        Me.gRadius.Name = "gRadius"
        Me.gRadius.Text = "Radius"
        '
        'txtRadiusX
        '
        Me.txtRadiusX.BackColor = System.Drawing.Color.Transparent
        Me.txtRadiusX.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRadiusX.Name = "txtRadiusX"
        Me.txtRadiusX.Text = "X"
        Me.txtRadiusX.Width = 80
        '
        'txtRadiusY
        '
        Me.txtRadiusY.BackColor = System.Drawing.Color.Transparent
        Me.txtRadiusY.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRadiusY.Name = "txtRadiusY"
        Me.txtRadiusY.Text = "Y"
        Me.txtRadiusY.Width = 80
        '
        'cmdRadiusReset
        '
        Me.cmdRadiusReset.Name = "cmdRadiusReset"
        Me.cmdRadiusReset.SmallImage = CType(resources.GetObject("cmdRadiusReset.SmallImage"), System.Drawing.Image)
        '
        'gGeometry
        '
        Me.gGeometry.Items.Add(Me.galGeometry)
        Me.gGeometry.Name = "gGeometry"
        Me.gGeometry.Text = "Geometry"
        '
        'galGeometry
        '
        Me.galGeometry.Expanded = False
        Me.galGeometry.LargeImage = CType(resources.GetObject("galGeometry.LargeImage"), System.Drawing.Image)
        Me.galGeometry.Name = "galGeometry"
        Me.galGeometry.SmallImage = CType(resources.GetObject("galGeometry.SmallImage"), System.Drawing.Image)
        Me.galGeometry.Text = "Plane"
        '
        'gTicker
        '
        Me.gTicker.Items.Add(Me.cboTickerType)
        Me.gTicker.Items.Add(Me.cboTickerDirection)
        Me.gTicker.Items.Add(Me.cboTickerSpeed)
        Me.gTicker.Name = "gTicker"
        Me.gTicker.Text = "Ticker"
        '
        'cboTickerType
        '
        Me.cboTickerType.DropDownStyle = C1.Win.C1Ribbon.RibbonComboBoxStyle.DropDownList
        Me.cboTickerType.Label = "Type"
        Me.cboTickerType.LabelWidth = 50
        Me.cboTickerType.Name = "cboTickerType"
        '
        'cboTickerDirection
        '
        Me.cboTickerDirection.DropDownStyle = C1.Win.C1Ribbon.RibbonComboBoxStyle.DropDownList
        Me.cboTickerDirection.Label = "Direction"
        Me.cboTickerDirection.LabelWidth = 50
        Me.cboTickerDirection.Name = "cboTickerDirection"
        '
        'cboTickerSpeed
        '
        Me.cboTickerSpeed.Label = "Speed"
        Me.cboTickerSpeed.LabelWidth = 50
        Me.cboTickerSpeed.Name = "cboTickerSpeed"
        '
        'gBounding
        '
        Me.gBounding.Items.Add(Me.mnuBoundingSource)
        Me.gBounding.Items.Add(Me.RibbonSeparator6)
        Me.gBounding.Items.Add(Me.txtBoundingX0)
        Me.gBounding.Items.Add(Me.txtBoundingX1)
        Me.gBounding.Items.Add(Me.RibbonSeparator5)
        Me.gBounding.Items.Add(Me.txtBoundingY0)
        Me.gBounding.Items.Add(Me.txtBoundingY1)
        Me.gBounding.Name = "gBounding"
        Me.gBounding.Text = "Bounding"
        '
        'mnuBoundingSource
        '
        Me.mnuBoundingSource.LargeImage = CType(resources.GetObject("mnuBoundingSource.LargeImage"), System.Drawing.Image)
        Me.mnuBoundingSource.Name = "mnuBoundingSource"
        Me.mnuBoundingSource.SmallImage = CType(resources.GetObject("mnuBoundingSource.SmallImage"), System.Drawing.Image)
        Me.mnuBoundingSource.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.mnuBoundingSource.Text = "None"
        Me.mnuBoundingSource.ToolTip = "Link the x, y, width and height values of this object to another object automatic" & _
    "ally."
        '
        'RibbonSeparator6
        '
        Me.RibbonSeparator6.Name = "RibbonSeparator6"
        '
        'txtBoundingX0
        '
        Me.txtBoundingX0.BackColor = System.Drawing.Color.Transparent
        Me.txtBoundingX0.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBoundingX0.Name = "txtBoundingX0"
        Me.txtBoundingX0.Text = "Left"
        '
        'txtBoundingX1
        '
        Me.txtBoundingX1.BackColor = System.Drawing.Color.Transparent
        Me.txtBoundingX1.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBoundingX1.Name = "txtBoundingX1"
        Me.txtBoundingX1.Text = "Right"
        '
        'RibbonSeparator5
        '
        Me.RibbonSeparator5.Name = "RibbonSeparator5"
        '
        'txtBoundingY0
        '
        Me.txtBoundingY0.BackColor = System.Drawing.Color.Transparent
        Me.txtBoundingY0.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBoundingY0.Name = "txtBoundingY0"
        Me.txtBoundingY0.Text = "Top"
        '
        'txtBoundingY1
        '
        Me.txtBoundingY1.BackColor = System.Drawing.Color.Transparent
        Me.txtBoundingY1.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBoundingY1.Name = "txtBoundingY1"
        Me.txtBoundingY1.Text = "Bottom"
        '
        'gAdvanced
        '
        Me.gAdvanced.Items.Add(Me.cboCompositingMode)
        Me.gAdvanced.Name = "gAdvanced"
        Me.gAdvanced.Text = "Advanced"
        '
        'cboCompositingMode
        '
        Me.cboCompositingMode.DropDownStyle = C1.Win.C1Ribbon.RibbonComboBoxStyle.DropDownList
        Me.cboCompositingMode.Label = "Compositing Mode"
        Me.cboCompositingMode.Name = "cboCompositingMode"
        '
        'gAnchor
        '
        Me.gAnchor.Items.Add(Me.cboAnchor)
        Me.gAnchor.Name = "gAnchor"
        Me.gAnchor.Text = "Anchor"
        '
        'cboAnchor
        '
        Me.cboAnchor.DropDownStyle = C1.Win.C1Ribbon.RibbonComboBoxStyle.DropDownList
        Me.cboAnchor.Name = "cboAnchor"
        '
        'rEffects
        '
        Me.rEffects.Groups.Add(Me.gOpacity)
        Me.rEffects.Groups.Add(Me.gShadow)
        Me.rEffects.Groups.Add(Me.gReflections)
        Me.rEffects.Groups.Add(Me.gSkew)
        Me.rEffects.Groups.Add(Me.gFlipEffect)
        Me.rEffects.Groups.Add(Me.gMask)
        Me.rEffects.Groups.Add(Me.gCrop)
        Me.rEffects.Name = "rEffects"
        Me.rEffects.Text = "Effects"
        '
        'gOpacity
        '
        Me.gOpacity.Items.Add(Me.tbTransparencyHost)
        Me.gOpacity.Name = "gOpacity"
        Me.gOpacity.Text = "Opacity"
        '
        'tbTransparencyHost
        '
        Me.tbTransparencyHost.BackColor = System.Drawing.Color.Transparent
        Me.tbTransparencyHost.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbTransparencyHost.Name = "tbTransparencyHost"
        '
        'gShadow
        '
        Me.gShadow.Items.Add(Me.galShadow)
        Me.gShadow.Name = "gShadow"
        Me.gShadow.Text = "Shadow"
        '
        'galShadow
        '
        Me.galShadow.Expanded = False
        Me.galShadow.LargeImage = CType(resources.GetObject("galShadow.LargeImage"), System.Drawing.Image)
        Me.galShadow.Name = "galShadow"
        Me.galShadow.SmallImage = CType(resources.GetObject("galShadow.SmallImage"), System.Drawing.Image)
        Me.galShadow.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.galShadow.Text = "None"
        '
        'gReflections
        '
        Me.gReflections.Items.Add(Me.galReflection)
        Me.gReflections.Name = "gReflections"
        Me.gReflections.Text = "Reflection"
        '
        'galReflection
        '
        Me.galReflection.Expanded = False
        Me.galReflection.LargeImage = My.Resources.Resources.reflection32
        Me.galReflection.Name = "galReflection"
        Me.galReflection.SmallImage = CType(resources.GetObject("galReflection.SmallImage"), System.Drawing.Image)
        Me.galReflection.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.galReflection.Text = "None"
        '
        'gSkew
        '
        Me.gSkew.Items.Add(Me.skewX)
        Me.gSkew.Items.Add(Me.skewY)
        Me.gSkew.Items.Add(Me.cmdSkewReset)
        Me.gSkew.Name = "gSkew"
        Me.gSkew.Text = "Skew"
        '
        'skewX
        '
        Me.skewX.BackColor = System.Drawing.Color.Transparent
        Me.skewX.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.skewX.Name = "skewX"
        '
        'skewY
        '
        Me.skewY.BackColor = System.Drawing.Color.Transparent
        Me.skewY.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.skewY.Name = "skewY"
        '
        'cmdSkewReset
        '
        Me.cmdSkewReset.Name = "cmdSkewReset"
        Me.cmdSkewReset.SmallImage = CType(resources.GetObject("cmdSkewReset.SmallImage"), System.Drawing.Image)
        '
        'gFlipEffect
        '
        Me.gFlipEffect.Items.Add(Me.chkVertical)
        Me.gFlipEffect.Items.Add(Me.chkHorizontal)
        Me.gFlipEffect.Name = "gFlipEffect"
        Me.gFlipEffect.Text = "Texture Flip"
        '
        'chkVertical
        '
        Me.chkVertical.Name = "chkVertical"
        Me.chkVertical.Text = "Vertical"
        '
        'chkHorizontal
        '
        Me.chkHorizontal.Name = "chkHorizontal"
        Me.chkHorizontal.Text = "Horizontal"
        '
        'gMask
        '
        Me.gMask.Items.Add(Me.mnuMask)
        Me.gMask.Name = "gMask"
        Me.gMask.Text = "Mask"
        '
        'mnuMask
        '
        Me.mnuMask.LargeImage = CType(resources.GetObject("mnuMask.LargeImage"), System.Drawing.Image)
        Me.mnuMask.Name = "mnuMask"
        Me.mnuMask.SmallImage = CType(resources.GetObject("mnuMask.SmallImage"), System.Drawing.Image)
        Me.mnuMask.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.mnuMask.Text = "None"
        Me.mnuMask.ToolTip = "Crops/masks all pixels that fall outside of the object selected in this menu"
        '
        'gCrop
        '
        Me.gCrop.Image = CType(resources.GetObject("gCrop.Image"), System.Drawing.Image)
        Me.gCrop.Items.Add(Me.RibbonToolBar2)
        Me.gCrop.Items.Add(Me.RibbonToolBar3)
        Me.gCrop.Items.Add(Me.RibbonToolBar4)
        Me.gCrop.Items.Add(Me.cmdCropReset)
        Me.gCrop.Name = "gCrop"
        Me.gCrop.Text = "Crop"
        '
        'RibbonToolBar2
        '
        Me.RibbonToolBar2.Items.Add(Me.tbCropX0)
        Me.RibbonToolBar2.Items.Add(Me.tbCropX1)
        Me.RibbonToolBar2.Name = "RibbonToolBar2"
        '
        'tbCropX0
        '
        Me.tbCropX0.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbCropX0.Name = "tbCropX0"
        '
        'tbCropX1
        '
        Me.tbCropX1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbCropX1.Name = "tbCropX1"
        '
        'RibbonToolBar3
        '
        Me.RibbonToolBar3.Items.Add(Me.tbCropY0)
        Me.RibbonToolBar3.Items.Add(Me.tbCropY1)
        Me.RibbonToolBar3.Name = "RibbonToolBar3"
        '
        'tbCropY0
        '
        Me.tbCropY0.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbCropY0.Name = "tbCropY0"
        '
        'tbCropY1
        '
        Me.tbCropY1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbCropY1.Name = "tbCropY1"
        '
        'RibbonToolBar4
        '
        Me.RibbonToolBar4.Items.Add(Me.tbCropFeather)
        Me.RibbonToolBar4.Name = "RibbonToolBar4"
        '
        'tbCropFeather
        '
        Me.tbCropFeather.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbCropFeather.Name = "tbCropFeather"
        '
        'cmdCropReset
        '
        Me.cmdCropReset.Name = "cmdCropReset"
        Me.cmdCropReset.SmallImage = CType(resources.GetObject("cmdCropReset.SmallImage"), System.Drawing.Image)
        '
        'rStoryboards
        '
        Me.rStoryboards.Groups.Add(Me.gClock)
        Me.rStoryboards.Groups.Add(Me.gPlayback)
        Me.rStoryboards.Groups.Add(Me.gStoryboard)
        Me.rStoryboards.Groups.Add(Me.gTransitions)
        Me.rStoryboards.Groups.Add(Me.gTransitionOptions)
        Me.rStoryboards.Groups.Add(Me.gTransitionOptionsContinuous)
        Me.rStoryboards.Groups.Add(Me.gDirection)
        Me.rStoryboards.Groups.Add(Me.gTransitionExtra)
        Me.rStoryboards.Name = "rStoryboards"
        Me.rStoryboards.Text = "Animations"
        '
        'gClock
        '
        Me.gClock.Items.Add(Me.tlbClock)
        Me.gClock.Items.Add(Me.cmdClockPause)
        Me.gClock.Items.Add(Me.cmdClockPlay)
        Me.gClock.Name = "gClock"
        Me.gClock.Text = "Clock"
        '
        'tlbClock
        '
        Me.tlbClock.Name = "tlbClock"
        '
        'cmdClockPause
        '
        Me.cmdClockPause.LargeImage = CType(resources.GetObject("cmdClockPause.LargeImage"), System.Drawing.Image)
        Me.cmdClockPause.Name = "cmdClockPause"
        Me.cmdClockPause.SmallImage = CType(resources.GetObject("cmdClockPause.SmallImage"), System.Drawing.Image)
        Me.cmdClockPause.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.cmdClockPause.Text = "Pause"
        Me.cmdClockPause.ToolTip = "Play/Pause all animations"
        '
        'cmdClockPlay
        '
        Me.cmdClockPlay.LargeImage = CType(resources.GetObject("cmdClockPlay.LargeImage"), System.Drawing.Image)
        Me.cmdClockPlay.Name = "cmdClockPlay"
        Me.cmdClockPlay.SmallImage = CType(resources.GetObject("cmdClockPlay.SmallImage"), System.Drawing.Image)
        Me.cmdClockPlay.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.cmdClockPlay.Text = "Play"
        Me.cmdClockPlay.Visible = False
        '
        'gPlayback
        '
        Me.gPlayback.Items.Add(Me.cmdTransitionsPlayStop)
        Me.gPlayback.Items.Add(Me.cmdPlayInOut)
        Me.gPlayback.Name = "gPlayback"
        Me.gPlayback.Text = "Storyboard Playback"
        '
        'cmdTransitionsPlayStop
        '
        Me.cmdTransitionsPlayStop.LargeImage = My.Resources.Resources.Play32
        Me.cmdTransitionsPlayStop.Name = "cmdTransitionsPlayStop"
        Me.cmdTransitionsPlayStop.SmallImage = CType(resources.GetObject("cmdTransitionsPlayStop.SmallImage"), System.Drawing.Image)
        Me.cmdTransitionsPlayStop.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.cmdTransitionsPlayStop.Text = "Play"
        Me.cmdTransitionsPlayStop.TextImageRelation = C1.Win.C1Ribbon.TextImageRelation.ImageAboveText
        '
        'cmdPlayInOut
        '
        Me.cmdPlayInOut.LargeImage = My.Resources.Resources.InOut32
        Me.cmdPlayInOut.Name = "cmdPlayInOut"
        Me.cmdPlayInOut.SmallImage = CType(resources.GetObject("cmdPlayInOut.SmallImage"), System.Drawing.Image)
        Me.cmdPlayInOut.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.cmdPlayInOut.Text = "In/Out"
        Me.cmdPlayInOut.TextImageRelation = C1.Win.C1Ribbon.TextImageRelation.ImageAboveText
        '
        'gStoryboard
        '
        Me.gStoryboard.Items.Add(Me.tblTransitions)
        Me.gStoryboard.Items.Add(Me.tPlayback1)
        Me.gStoryboard.Items.Add(Me.RibbonToolBar5)
        Me.gStoryboard.Name = "gStoryboard"
        Me.gStoryboard.Text = "Storyboard"
        '
        'tblTransitions
        '
        Me.tblTransitions.Name = "tblTransitions"
        '
        'tPlayback1
        '
        Me.tPlayback1.Items.Add(Me.cboTransition)
        Me.tPlayback1.Name = "tPlayback1"
        '
        'cboTransition
        '
        Me.cboTransition.DropDownStyle = C1.Win.C1Ribbon.RibbonComboBoxStyle.DropDownList
        Me.cboTransition.Name = "cboTransition"
        Me.cboTransition.TextAreaWidth = 90
        '
        'RibbonToolBar5
        '
        Me.RibbonToolBar5.Items.Add(Me.cmdPrevEvent)
        Me.RibbonToolBar5.Items.Add(Me.cmdNextEvent)
        Me.RibbonToolBar5.Items.Add(Me.mnuStoryboardTools)
        Me.RibbonToolBar5.Items.Add(Me.cmdAnimationReport)
        Me.RibbonToolBar5.Name = "RibbonToolBar5"
        '
        'cmdPrevEvent
        '
        Me.cmdPrevEvent.LargeImage = CType(resources.GetObject("cmdPrevEvent.LargeImage"), System.Drawing.Image)
        Me.cmdPrevEvent.Name = "cmdPrevEvent"
        Me.cmdPrevEvent.SmallImage = CType(resources.GetObject("cmdPrevEvent.SmallImage"), System.Drawing.Image)
        Me.cmdPrevEvent.TextImageRelation = C1.Win.C1Ribbon.TextImageRelation.ImageAboveText
        '
        'cmdNextEvent
        '
        Me.cmdNextEvent.LargeImage = CType(resources.GetObject("cmdNextEvent.LargeImage"), System.Drawing.Image)
        Me.cmdNextEvent.Name = "cmdNextEvent"
        Me.cmdNextEvent.SmallImage = CType(resources.GetObject("cmdNextEvent.SmallImage"), System.Drawing.Image)
        Me.cmdNextEvent.TextImageRelation = C1.Win.C1Ribbon.TextImageRelation.ImageAboveText
        '
        'mnuStoryboardTools
        '
        Me.mnuStoryboardTools.Items.Add(Me.mnuStoryboardCopyTo)
        Me.mnuStoryboardTools.Name = "mnuStoryboardTools"
        Me.mnuStoryboardTools.SmallImage = CType(resources.GetObject("mnuStoryboardTools.SmallImage"), System.Drawing.Image)
        '
        'mnuStoryboardCopyTo
        '
        Me.mnuStoryboardCopyTo.Name = "mnuStoryboardCopyTo"
        Me.mnuStoryboardCopyTo.SmallImage = CType(resources.GetObject("mnuStoryboardCopyTo.SmallImage"), System.Drawing.Image)
        Me.mnuStoryboardCopyTo.Text = "Copy To"
        '
        'cmdAnimationReport
        '
        Me.cmdAnimationReport.Name = "cmdAnimationReport"
        Me.cmdAnimationReport.SmallImage = CType(resources.GetObject("cmdAnimationReport.SmallImage"), System.Drawing.Image)
        Me.cmdAnimationReport.ToolTip = "View a list of all Animations in this Document."
        '
        'gTransitions
        '
        Me.gTransitions.Items.Add(Me.tbTransition1)
        Me.gTransitions.Items.Add(Me.tbTransition2)
        Me.gTransitions.Items.Add(Me.tbTransition3)
        Me.gTransitions.Items.Add(Me.glTransitions)
        Me.gTransitions.Name = "gTransitions"
        Me.gTransitions.Text = "Transitions"
        '
        'tbTransition1
        '
        Me.tbTransition1.Name = "tbTransition1"
        Me.tbTransition1.Pressed = True
        Me.tbTransition1.SmallImage = My.Resources.Resources._1black16
        Me.tbTransition1.ToggleGroupName = "Transition"
        '
        'tbTransition2
        '
        Me.tbTransition2.Name = "tbTransition2"
        Me.tbTransition2.SmallImage = My.Resources.Resources._2black16
        Me.tbTransition2.ToggleGroupName = "Transition"
        '
        'tbTransition3
        '
        Me.tbTransition3.Name = "tbTransition3"
        Me.tbTransition3.SmallImage = My.Resources.Resources._3black16
        Me.tbTransition3.ToggleGroupName = "Transition"
        '
        'glTransitions
        '
        Me.glTransitions.ItemSize = New System.Drawing.Size(40, 16)
        Me.glTransitions.Name = "glTransitions"
        Me.glTransitions.SmallImage = CType(resources.GetObject("glTransitions.SmallImage"), System.Drawing.Image)
        Me.glTransitions.SupportedGroupSizing = C1.Win.C1Ribbon.SupportedGroupSizing.TextAlwaysVisible
        Me.glTransitions.Text = "Transitions"
        '
        'gTransitionOptions
        '
        Me.gTransitionOptions.Items.Add(Me.cboTransitionDelay)
        Me.gTransitionOptions.Items.Add(Me.cboTransitionDuration)
        Me.gTransitionOptions.Items.Add(Me.cboAnimationStyle)
        Me.gTransitionOptions.Items.Add(Me.chkReverse)
        Me.gTransitionOptions.Name = "gTransitionOptions"
        Me.gTransitionOptions.Text = "Timing"
        '
        'cboTransitionDelay
        '
        Me.cboTransitionDelay.Label = "Delay"
        Me.cboTransitionDelay.LabelWidth = 50
        Me.cboTransitionDelay.Name = "cboTransitionDelay"
        Me.cboTransitionDelay.TextAreaWidth = 70
        '
        'cboTransitionDuration
        '
        Me.cboTransitionDuration.AutoCompleteMode = C1.Win.C1Ribbon.ComboBoxAutoCompleteMode.None
        Me.cboTransitionDuration.Label = "Duration"
        Me.cboTransitionDuration.LabelWidth = 50
        Me.cboTransitionDuration.Name = "cboTransitionDuration"
        Me.cboTransitionDuration.TextAreaWidth = 70
        '
        'cboAnimationStyle
        '
        Me.cboAnimationStyle.DropDownStyle = C1.Win.C1Ribbon.RibbonComboBoxStyle.DropDownList
        Me.cboAnimationStyle.Label = "Style"
        Me.cboAnimationStyle.LabelWidth = 50
        Me.cboAnimationStyle.Name = "cboAnimationStyle"
        Me.cboAnimationStyle.TextAreaWidth = 70
        '
        'chkReverse
        '
        Me.chkReverse.Name = "chkReverse"
        Me.chkReverse.Text = "Reverse"
        '
        'gTransitionOptionsContinuous
        '
        Me.gTransitionOptionsContinuous.Items.Add(Me.cboTransitionSpeed)
        Me.gTransitionOptionsContinuous.Name = "gTransitionOptionsContinuous"
        Me.gTransitionOptionsContinuous.Text = "Timing"
        '
        'cboTransitionSpeed
        '
        Me.cboTransitionSpeed.Label = "Speed"
        Me.cboTransitionSpeed.LabelWidth = 50
        Me.cboTransitionSpeed.Name = "cboTransitionSpeed"
        Me.cboTransitionSpeed.TextAreaWidth = 60
        '
        'gDirection
        '
        Me.gDirection.Items.Add(Me.UiDirectionControlHost1)
        Me.gDirection.Name = "gDirection"
        Me.gDirection.Text = "Direction"
        '
        'UiDirectionControlHost1
        '
        Me.UiDirectionControlHost1.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UiDirectionControlHost1.Name = "UiDirectionControlHost1"
        '
        'gTransitionExtra
        '
        Me.gTransitionExtra.Items.Add(Me.cboAxis)
        Me.gTransitionExtra.Name = "gTransitionExtra"
        Me.gTransitionExtra.Text = "Options"
        '
        'cboAxis
        '
        Me.cboAxis.DropDownStyle = C1.Win.C1Ribbon.RibbonComboBoxStyle.DropDownList
        Me.cboAxis.Label = "Axis"
        Me.cboAxis.Name = "cboAxis"
        Me.cboAxis.TextAreaWidth = 40
        '
        'tData
        '
        Me.tData.Groups.Add(Me.gData)
        Me.tData.Name = "tData"
        Me.tData.Text = "Data"
        '
        'gData
        '
        Me.gData.Items.Add(Me.chkDataHidden)
        Me.gData.Items.Add(Me.chkDataNoEvents)
        Me.gData.Items.Add(Me.chkDataVisible)
        Me.gData.Items.Add(Me.chkDataTextColor)
        Me.gData.Name = "gData"
        Me.gData.Text = "Options"
        '
        'chkDataHidden
        '
        Me.chkDataHidden.Name = "chkDataHidden"
        Me.chkDataHidden.Text = "Hidden"
        '
        'chkDataNoEvents
        '
        Me.chkDataNoEvents.Name = "chkDataNoEvents"
        Me.chkDataNoEvents.Text = "Disable Events"
        '
        'chkDataVisible
        '
        Me.chkDataVisible.Name = "chkDataVisible"
        Me.chkDataVisible.Text = "Show Visible Toggle"
        '
        'RibbonTopToolBar1
        '
        Me.RibbonTopToolBar1.Name = "RibbonTopToolBar1"
        Me.RibbonTopToolBar1.Visible = False
        '
        'cStatusBar
        '
        Me.cStatusBar.AutoSizeElement = C1.Framework.AutoSizeElement.Width
        Me.cStatusBar.LeftPaneItems.Add(Me.lblFormat)
        Me.cStatusBar.LeftPaneItems.Add(Me.lblFPS)
        Me.cStatusBar.LeftPaneItems.Add(Me.RibbonSeparator2)
        Me.cStatusBar.LeftPaneItems.Add(Me.lblPosition)
        Me.cStatusBar.Location = New System.Drawing.Point(0, 611)
        Me.cStatusBar.Name = "cStatusBar"
        Me.cStatusBar.RightPaneItems.Add(Me.cmdSafeAreas)
        Me.cStatusBar.RightPaneItems.Add(Me.cmdAlignLock)
        Me.cStatusBar.RightPaneItems.Add(Me.tbZoom)
        Me.cStatusBar.RightPaneItems.Add(Me.cmdFitWindow)
        Me.cStatusBar.Size = New System.Drawing.Size(1277, 22)
        Me.cStatusBar.VisualStyle = C1.Win.C1Ribbon.VisualStyle.Custom
        '
        'lblFormat
        '
        Me.lblFormat.Name = "lblFormat"
        Me.lblFormat.Text = "Format"
        '
        'lblFPS
        '
        Me.lblFPS.Name = "lblFPS"
        Me.lblFPS.Text = "0 FPS"
        '
        'RibbonSeparator2
        '
        Me.RibbonSeparator2.Name = "RibbonSeparator2"
        '
        'lblPosition
        '
        Me.lblPosition.Name = "lblPosition"
        Me.lblPosition.SmallImage = CType(resources.GetObject("lblPosition.SmallImage"), System.Drawing.Image)
        Me.lblPosition.Text = "0,0"
        '
        'cmdSafeAreas
        '
        Me.cmdSafeAreas.Name = "cmdSafeAreas"
        Me.cmdSafeAreas.Pressed = True
        Me.cmdSafeAreas.SmallImage = CType(resources.GetObject("cmdSafeAreas.SmallImage"), System.Drawing.Image)
        Me.cmdSafeAreas.Text = "Safe Areas"
        '
        'cmdAlignLock
        '
        Me.cmdAlignLock.Name = "cmdAlignLock"
        Me.cmdAlignLock.Pressed = True
        Me.cmdAlignLock.SmallImage = CType(resources.GetObject("cmdAlignLock.SmallImage"), System.Drawing.Image)
        Me.cmdAlignLock.Text = "Align Lock"
        '
        'tbZoom
        '
        Me.tbZoom.Maximum = 400
        Me.tbZoom.Minimum = 1
        Me.tbZoom.Name = "tbZoom"
        Me.tbZoom.StepFrequency = 1
        Me.tbZoom.TickFrequency = 0
        Me.tbZoom.Value = 100
        '
        'cmdFitWindow
        '
        Me.cmdFitWindow.Name = "cmdFitWindow"
        Me.cmdFitWindow.SmallImage = CType(resources.GetObject("cmdFitWindow.SmallImage"), System.Drawing.Image)
        Me.cmdFitWindow.Text = "Fit To Window"
        '
        'ctxRightClick
        '
        Me.ctxRightClick.Name = "ctxRightClick"
        Me.ctxRightClick.Size = New System.Drawing.Size(61, 4)
        '
        'chkDataTextColor
        '
        Me.chkDataTextColor.Name = "chkDataTextColor"
        Me.chkDataTextColor.Text = "Show Text Color"
        '
        'frmmain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1277, 633)
        Me.Controls.Add(Me.pContent)
        Me.Controls.Add(Me.pTools)
        Me.Controls.Add(Me.pLayers)
        Me.Controls.Add(Me.rMenu)
        Me.Controls.Add(Me.cStatusBar)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmmain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GT Designer"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pContent.ResumeLayout(False)
        Me.pLayers.ResumeLayout(False)
        Me.pObjectsHolder.ResumeLayout(False)
        Me.pLayersToolbar.ResumeLayout(False)
        Me.pTools.ResumeLayout(False)
        Me.pTools.PerformLayout()
        Me.tControls.ResumeLayout(False)
        Me.tControls.PerformLayout()
        CType(Me.rMenu, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cStatusBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
