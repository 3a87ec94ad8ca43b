Imports GraphicsEngine

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmmain
    Inherits System.Windows.Forms.Form

    Private m_Instance As GraphicsEngine.GraphicsInstance
    Private m_Window As GraphicsEngine.GraphicsWindow
    Private m_SwapChain9 As D2DEngine.D3D9SwapChainDestination
    Private Const GT_FILTER As String = "GT Documents (*.gtxml;*.gtzip)|*.gtxml;*.gtzip|GT Zip (*.gtzip)|*.gtzip|GT XML (*.gtxml)|*.gtxml"
    Private m_Filename As String
    Private m_FillBrush As UIBrushManager
    Private m_StrokeBrush As UIBrushManager
    Private m_Text As UITextManager
    Private m_Transitions As UIAnimationsManager
    Private m_Arrange As UIArrangeManager
    Private m_Format As UIFormatManager
    Private m_Effects As UIEffectsManager
    Private m_Styles As UIStylesManager
    Private m_Data As UIDataManager
    Private m_Title As String

    Private m_StopWatch As Stopwatch

    'Component designer variable
    Private components As System.ComponentModel.IContainer


    Friend WithEvents timTick As System.Windows.Forms.Timer
    Friend WithEvents pContent As System.Windows.Forms.Panel
    Friend WithEvents pLayers As System.Windows.Forms.Panel
    Friend WithEvents oObjects As UIObjectList
    Friend WithEvents pLayersToolbar As System.Windows.Forms.Panel
    Friend WithEvents cmdAddObject As GraphicsUI.UIButton
    Friend WithEvents cmdDeleteObject As GraphicsUI.UIButton
    Friend WithEvents pObjectsHolder As UIObjectPanel
    Friend WithEvents pTools As System.Windows.Forms.Panel
    Friend WithEvents tControls As System.Windows.Forms.ToolStrip
    Friend WithEvents toolCursor As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolText As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolRectangle As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolEllipse As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolImage As System.Windows.Forms.ToolStripButton
    Friend WithEvents pctPreview As UIRenderTarget
    Friend WithEvents rMenu As C1.Win.C1Ribbon.C1Ribbon
    Friend WithEvents rAppMenu As C1.Win.C1Ribbon.RibbonApplicationMenu
    Friend WithEvents RibbonBottomToolBar1 As C1.Win.C1Ribbon.RibbonBottomToolBar
    Friend WithEvents RibbonConfigToolBar1 As C1.Win.C1Ribbon.RibbonConfigToolBar
    Friend WithEvents RibbonQat1 As C1.Win.C1Ribbon.RibbonQat
    Friend WithEvents rHome As C1.Win.C1Ribbon.RibbonTab
    Friend WithEvents RibbonTopToolBar1 As C1.Win.C1Ribbon.RibbonTopToolBar
    Friend WithEvents rFormat As C1.Win.C1Ribbon.RibbonTab
    Friend WithEvents gLocation As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents gDimensions As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents gFont As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents rtFont As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents cboRFontName As UIFontControlHost
    Friend WithEvents cboRFontSize As UIComboControlHost
    Friend WithEvents rtFontStyle As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents cmdItalic As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents cmdStrikethrough As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents rStoryboards As C1.Win.C1Ribbon.RibbonTab
    Friend WithEvents gStoryboard As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents tblTransitions As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents cmdTransitionsPlayStop As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdNew As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdOpen As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdSave As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdSaveAs As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents gRadius As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents gText As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents tblTextHAlign As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents cmdTextLeft As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents cmdTextCenter As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents cmdTextRight As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents cmdTextJustify As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents cmdUnderline As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents tblTextValign As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents cmdTextVAlignTop As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents cmdTextVAlignMiddle As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents cmdTextVAlignBottom As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents gTransitions As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents glTransitions As C1.Win.C1Ribbon.RibbonGallery
    Friend WithEvents cStatusBar As C1.Win.C1Ribbon.C1StatusBar
    Friend WithEvents tbZoom As C1.Win.C1Ribbon.RibbonTrackBar
    Friend WithEvents gFillBrush As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents mnuFillBrush As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents RibbonColorPickerItem1 As C1.Win.C1Ribbon.RibbonColorPickerItem
    Friend WithEvents RibbonMenu2 As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents RibbonButton1 As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents RibbonGallery1 As C1.Win.C1Ribbon.RibbonGallery
    Friend WithEvents RibbonGalleryItem1 As C1.Win.C1Ribbon.RibbonGalleryItem
    Friend WithEvents gStrokeBrush As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents mnuStrokeBrush As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents RibbonColorPickerItem11 As C1.Win.C1Ribbon.RibbonColorPickerItem
    Friend WithEvents RibbonMenu21 As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents RibbonButton11 As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents RibbonGallery11 As C1.Win.C1Ribbon.RibbonGallery
    Friend WithEvents RibbonGalleryItem11 As C1.Win.C1Ribbon.RibbonGalleryItem
    Friend WithEvents cboStrokeThickness As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents cboStrokeStyle As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents gArrange As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents RibbonToolBar1 As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents mnuAlign As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents cmdBringForward As C1.Win.C1Ribbon.RibbonSplitButton
    Friend WithEvents cmdSendBackward As C1.Win.C1Ribbon.RibbonSplitButton
    Friend WithEvents cmdAlignLeft As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdAlignCenter As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdAlignRight As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents sepAlign As C1.Win.C1Ribbon.RibbonSeparator
    Friend WithEvents cmdAlignTop As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdAlignMiddle As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdAlignBottom As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents rEffects As C1.Win.C1Ribbon.RibbonTab
    Friend WithEvents gShadow As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents gSkew As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents skewX As UITrackBarControlHost
    Friend WithEvents skewY As UITrackBarControlHost
    Friend WithEvents gReflections As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents galReflection As C1.Win.C1Ribbon.RibbonGallery
    Friend WithEvents galShadow As C1.Win.C1Ribbon.RibbonGallery
    Friend WithEvents gFlipEffect As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents chkVertical As C1.Win.C1Ribbon.RibbonCheckBox
    Friend WithEvents chkHorizontal As C1.Win.C1Ribbon.RibbonCheckBox
    Friend WithEvents RibbonSeparator1 As C1.Win.C1Ribbon.RibbonSeparator
    Friend WithEvents cmdImportPSD As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents lblFPS As C1.Win.C1Ribbon.RibbonLabel
    Friend WithEvents cmdExportPNG As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents RibbonSeparator2 As C1.Win.C1Ribbon.RibbonSeparator
    Friend WithEvents lblPosition As C1.Win.C1Ribbon.RibbonLabel
    Friend WithEvents mnuDock As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents cmdDockTop As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdDockFill As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdDockLeft As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdDockRight As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdDockBottom As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents gTransitionOptions As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents cboTransitionDelay As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents cboTransitionDuration As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents chkReverse As C1.Win.C1Ribbon.RibbonCheckBox
    Friend WithEvents cmdPlayInOut As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cboAnimationStyle As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents gTest As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents cmdTest As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents toolText3D As System.Windows.Forms.ToolStripButton
    Friend WithEvents gMask As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents mnuMask As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents cmdWordWrapping As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents toolTicker As System.Windows.Forms.ToolStripButton
    Friend WithEvents gGeometry As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents galGeometry As C1.Win.C1Ribbon.RibbonGallery
    Friend WithEvents gClock As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents tlbClock As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents cmdClockPlay As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdClockPause As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents gDirection As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents UiDirectionControlHost1 As UIDirectionControlHost
    Friend WithEvents cmdUppercase As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents gTransitionOptionsContinuous As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents cboTransitionSpeed As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents gRotate As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents gOpacity As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents tbTransparencyHost As UITrackBarControlHost
    Friend WithEvents tbTransition1 As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents tbTransition2 As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents tbTransition3 As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents txtLocationX As UIDragNumberBoxHost
    Friend WithEvents txtLocationY As UIDragNumberBoxHost
    Friend WithEvents txtLocationZ As UIDragNumberBoxHost
    Friend WithEvents txtRotateX As UIDragNumberBoxHost
    Friend WithEvents txtRotateY As UIDragNumberBoxHost
    Friend WithEvents txtRotateZ As UIDragNumberBoxHost
    Friend WithEvents txtDimensionsWidth As UIDragNumberBoxHost
    Friend WithEvents txtDimensionsHeight As UIDragNumberBoxHost
    Friend WithEvents txtDimensionsDepth As UIDragNumberBoxHost
    Friend WithEvents txtRadiusX As UIDragNumberBoxHost
    Friend WithEvents txtRadiusY As UIDragNumberBoxHost
    Friend WithEvents tStyles As C1.Win.C1Ribbon.RibbonTab
    Friend WithEvents gStyleOptions As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents gStyles As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents galStyles As C1.Win.C1Ribbon.RibbonGallery
    Friend WithEvents mnuStyleSets As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents cmdUndoSmall As C1.Win.C1Ribbon.RibbonSplitButton
    Friend WithEvents cmdRedoSmall As C1.Win.C1Ribbon.RibbonSplitButton
    Friend WithEvents mnuTextAutoSize As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents gTicker As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents cboTickerType As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents cboTickerSpeed As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents cboTickerDirection As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents tData As C1.Win.C1Ribbon.RibbonTab
    Friend WithEvents gData As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents chkDataHidden As C1.Win.C1Ribbon.RibbonCheckBox
    Friend WithEvents chkDataNoEvents As C1.Win.C1Ribbon.RibbonCheckBox
    Friend WithEvents gCrop As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents RibbonToolBar2 As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents tbCropX0 As UITrackBarControlHost
    Friend WithEvents tbCropX1 As UITrackBarControlHost
    Friend WithEvents RibbonToolBar3 As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents tbCropY0 As UITrackBarControlHost
    Friend WithEvents tbCropY1 As UITrackBarControlHost
    Friend WithEvents RibbonToolBar4 As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents tbCropFeather As UITrackBarControlHost
    Friend WithEvents cmdPrevEvent As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdNextEvent As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents gImage As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents tbImage As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents cmdImageBrowse As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cboImageSize As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents cmdGroup As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cmdCutSmall As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdCopySmall As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdPasteSmall As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents RibbonSeparator3 As C1.Win.C1Ribbon.RibbonSeparator
    Friend WithEvents mnuStoryboardTools As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents mnuStoryboardCopyTo As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents lblFormat As C1.Win.C1Ribbon.RibbonLabel
    Friend WithEvents cmdLog As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents RibbonSeparator4 As C1.Win.C1Ribbon.RibbonSeparator
    Friend WithEvents lstRecent As C1.Win.C1Ribbon.RibbonListItem
    Friend WithEvents gAdvanced As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents cboCompositingMode As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents cmdTest2 As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdHelp As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents toolTriangle As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolRightTriangle As System.Windows.Forms.ToolStripButton
    Friend WithEvents gPlayback As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents tPlayback1 As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents cboTransition As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents gUndo As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents gClipboard As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents cmdCut As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdCopy As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdPaste As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdUndoBig As C1.Win.C1Ribbon.RibbonSplitButton
    Friend WithEvents cmdRedoBig As C1.Win.C1Ribbon.RibbonSplitButton
    Friend WithEvents cmdSkewReset As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdCropReset As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdRadiusReset As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdSafeAreas As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents ctxRightClick As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmdPlayTransitions As GraphicsUI.UIButton
    Friend WithEvents cmdPlayInOutTransitions As GraphicsUI.UIButton
    Friend WithEvents RibbonToolBar5 As C1.Win.C1Ribbon.RibbonToolBar
    Friend WithEvents gTransitionExtra As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents cboAxis As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents ContentHScroll As System.Windows.Forms.HScrollBar
    Friend WithEvents ContentVScroll As System.Windows.Forms.VScrollBar
    Friend WithEvents cmdFitWindow As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdRTL As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents cboFontWeight As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents cmdAlignLock As C1.Win.C1Ribbon.RibbonToggleButton
    Friend WithEvents cmdAnimationReport As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cmdResize As C1.Win.C1Ribbon.RibbonButton
    Friend WithEvents cboStrokeCorners As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents toolQRCode As System.Windows.Forms.ToolStripButton
    Friend WithEvents chkDataVisible As C1.Win.C1Ribbon.RibbonCheckBox
    Friend WithEvents gBounding As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents mnuBoundingSource As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents RibbonSeparator5 As C1.Win.C1Ribbon.RibbonSeparator
    Friend WithEvents RibbonSeparator6 As C1.Win.C1Ribbon.RibbonSeparator
    Friend WithEvents txtBoundingX0 As UIDragNumberBoxHost
    Friend WithEvents txtBoundingX1 As UIDragNumberBoxHost
    Friend WithEvents txtBoundingY0 As UIDragNumberBoxHost
    Friend WithEvents txtBoundingY1 As UIDragNumberBoxHost
    Friend WithEvents mnuTextLineHeight As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents gAnchor As C1.Win.C1Ribbon.RibbonGroup
    Friend WithEvents cboAnchor As C1.Win.C1Ribbon.RibbonComboBox
    Friend WithEvents mnuTextLetterSpacing As C1.Win.C1Ribbon.RibbonMenu
    Friend WithEvents chkDataTextColor As C1.Win.C1Ribbon.RibbonCheckBox
End Class
