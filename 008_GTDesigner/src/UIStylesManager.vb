Imports GraphicsEngine
Imports C1.Win.C1Ribbon

''' <summary>
''' The Styles tab: a style set (picked from the menu) lists styles in the gallery, and picking a
''' style gives the selected objects its fill and stroke colors as one undo step.
''' </summary>
Public Class UIStylesManager
    Inherits UIManagerBase

    ''' <summary>
    ''' Style sets: each style is a name, a fill color and a stroke color (ARGB hex).
    ''' </summary>
    Private Shared ReadOnly m_Sets As New Dictionary(Of String, String()()) From {
        {"Basic", New String()() {New String() {"White", "FFFFFFFF", "FF000000"}, New String() {"Black", "FF000000", "FFFFFFFF"},
                                  New String() {"Blue", "FF1A3C75", "FFFFFFFF"}, New String() {"Red", "FFC00000", "FFFFFFFF"},
                                  New String() {"Yellow", "FFFFC000", "FF000000"}, New String() {"Green", "FF00B050", "FFFFFFFF"}}},
        {"Broadcast", New String()() {New String() {"Lower Third", "CC002060", "FFFFFFFF"}, New String() {"Caption", "B3000000", "FFFFFFFF"},
                                      New String() {"Highlight", "FFFFFF00", "FF000000"}, New String() {"Alert", "FFFF0000", "FFFFFFFF"}}}}

    Private m_Factory As GraphicsFactory
    Private m_Tab As RibbonTab
    Private m_Menu As RibbonMenu
    Private WithEvents m_Gallery As RibbonGallery
    Private m_ObjectManager As UIObjectsManager

    Public Sub New(f As GraphicsFactory, tStyles As RibbonTab, mnuStyleSets As RibbonMenu, galStyles As RibbonGallery)
        m_Factory = f
        m_Tab = tStyles
        m_Menu = mnuStyleSets
        m_Gallery = galStyles
        ' The menu is rebuilt from m_Sets, one button per set name.
        m_Menu.Items.Clear()
        For Each name As String In m_Sets.Keys
            ' Each handler captures its own copy of the set name.
            Dim n As String = name
            AddHandler CType(m_Menu.Items.Add(name), RibbonButton).Click, Sub() FillStyles(n)
        Next
        ' The gallery starts with the first set the dictionary yields.
        FillStyles(m_Sets.Keys.First())
        UpdateUI()
    End Sub

    Public Sub SetObjectManager(m As UIObjectsManager)
        m_ObjectManager = m
    End Sub

    Private Sub FillStyles(setName As String)
        ' SelectedIndex is reset to -1 so no style shows as picked; the gallery handler returns
        ' while Updating is set and when SelectedItem is Nothing.
        BeginUpdate()
        m_Menu.Text = setName
        m_Gallery.Items.Clear()
        For Each s As String() In m_Sets(setName)
            ' Each gallery item keeps its whole style row in Tag, read back when a style is
            ' picked.
            m_Gallery.Items.Add(s(0)).Tag = s
        Next
        m_Gallery.SelectedIndex = -1
        EndUpdate()
    End Sub

    Protected Overrides Sub UpdateUI()
        ' The tab is enabled only when at least one object is selected and the first one is not a
        ' layer.
        m_Tab.Enabled = m_Objects.Length > 0 AndAlso Not TypeOf m_Objects(0) Is LayerObject
    End Sub

    Private Sub m_Gallery_SelectedIndexChanged(sender As Object, e As EventArgs) Handles m_Gallery.SelectedIndexChanged
        If Updating OrElse m_Gallery.SelectedItem Is Nothing Then Return
        Dim oo() As GraphicsObject = GetAllObjects()
        If oo Is Nothing Then Return
        Dim s As String() = m_Gallery.SelectedItem.Tag
        ' Convert.ToInt32 with base 16 reads the eight hex digits as a signed ARGB value, so
        ' "FFFFFFFF" becomes -1 without overflow; the top byte is alpha, so "B3..." gives a partly
        ' transparent color.
        Dim fill As ColorF = D2DEngine.GDIHelper.FromColor(Color.FromArgb(Convert.ToInt32(s(1), 16)))
        Dim stroke As ColorF = D2DEngine.GDIHelper.FromColor(Color.FromArgb(Convert.ToInt32(s(2), 16)))
        Using CreateUndoXMLMulti("Style")
            For Each o As GraphicsObject In oo
                ' Fill and stroke are set independently: an object of both base types gets both
                ' colors, one of neither is left unchanged.
                If TypeOf o Is BrushObjectBase Then
                    With DirectCast(o, BrushObjectBase).Fill
                        .Type = GraphicsBrushType.Color
                        .Color = fill
                    End With
                End If
                If TypeOf o Is StrokeObjectBase Then
                    With DirectCast(o, StrokeObjectBase).StrokeBrush
                        .Type = GraphicsBrushType.Color
                        .Color = stroke
                    End With
                End If
            Next
        End Using
        ' OnObjectsEdited re-reads the selection, raises SelectedObjectsEdited and repaints the
        ' instance.
        If m_ObjectManager IsNot Nothing Then m_ObjectManager.OnObjectsEdited()
    End Sub

End Class
