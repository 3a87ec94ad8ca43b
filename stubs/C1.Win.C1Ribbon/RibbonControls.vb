' Stand-in for the ComponentOne ribbon (C1.Win.C1Ribbon, not served): combo boxes, galleries, color pickers and the ribbon itself on plain WinForms controls.
Imports System.ComponentModel

Namespace C1.Win.C1Ribbon

    ''' <summary>
    ''' A labelled combo box. Its items are buttons (text and image) or plain text. ChangeCommitted
    ''' is raised when the user picks an item or presses Enter.
    ''' </summary>
    Public Class RibbonComboBox
        Inherits RibbonContainerItem

        Private m_Combo As New ComboBox With {.Width = 100}
        Private m_Label As New Label With {.AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Anchor = AnchorStyles.Left}

        Public Event ChangeCommitted As EventHandler
        Public Event TextChanged As EventHandler

        ''' <summary>
        ''' This is only stored and is never passed to the inner ComboBox, whereas the ComponentOne
        ''' combo box applies its autocomplete mode.
        ''' </summary>
        Public Property AutoCompleteMode As ComboBoxAutoCompleteMode

        Public Sub New()
            AddHandler m_Combo.SelectionChangeCommitted, Sub()
                                                             m_Combo.Text = m_Combo.SelectedItem
                                                             RaiseEvent ChangeCommitted(Me, EventArgs.Empty)
                                                         End Sub
            AddHandler m_Combo.KeyDown, Sub(s, e)
                                            If e.KeyCode = Keys.Enter Then RaiseEvent ChangeCommitted(Me, EventArgs.Empty)
                                        End Sub
            AddHandler m_Combo.TextChanged, Sub() RaiseEvent TextChanged(Me, EventArgs.Empty)
            AddHandler m_Combo.DropDown, Sub() ItemsChanged(Items)
        End Sub

        Public Property Label As String
            Get
                Return m_Label.Text
            End Get
            Set(value As String)
                m_Label.Text = value
            End Set
        End Property

        ''' <summary>
        ''' This is only stored: the label here stays AutoSize, unlike ComponentOne, where it sets
        ''' the label's width.
        ''' </summary>
        Public Property LabelWidth As Integer
        Public Property TextAreaWidth As Integer
            Get
                Return m_Combo.Width
            End Get
            Set(value As Integer)
                m_Combo.Width = value
            End Set
        End Property

        ''' <summary>
        ''' The setter ignores its value, so the getter always reports DropDown here, whereas the
        ''' ComponentOne combo box takes the style it is given.
        ''' </summary>
        Public Property DropDownStyle As RibbonComboBoxStyle
            Get
                Return If(m_Combo.DropDownStyle = ComboBoxStyle.DropDownList, RibbonComboBoxStyle.DropDownList, RibbonComboBoxStyle.DropDown)
            End Get
            Set(value As RibbonComboBoxStyle)
                ' The text of a drop-down list is still set by code, so the box stays editable.
                m_Combo.DropDownStyle = ComboBoxStyle.DropDown
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                Return m_Combo.Text
            End Get
            Set(value As String)
                m_Combo.Text = value
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return m_Combo.Items.IndexOf(m_Combo.Text)
            End Get
            Set(value As Integer)
                m_Combo.Text = If(value < 0, "", m_Combo.Items(value))
            End Set
        End Property

        Protected Overrides Function CreateView() As Control
            Dim f As FlowLayoutPanel = NewFlow()
            f.Controls.Add(m_Label)
            f.Controls.Add(m_Combo)
            Return f
        End Function

        Protected Overrides Sub UpdateView()
            If m_View IsNot Nothing Then
                m_View.Enabled = Enabled
                m_View.Visible = Visible
            End If
        End Sub

        Friend Overrides Sub ItemsChanged(items As RibbonItemCollection)
            Dim t As String = m_Combo.Text
            m_Combo.Items.Clear()
            For Each it As RibbonItem In items
                m_Combo.Items.Add(If(it.Text, ""))
            Next
            m_Combo.Text = t
        End Sub
    End Class

    Public Class RibbonGalleryItem
        Inherits RibbonItem
    End Class

    ''' <summary>
    ''' A list of picture items shown as a drop-down list, with its menu items behind a button.
    ''' SelectedIndexChanged is raised on every change of the selection.
    ''' </summary>
    Public Class RibbonGallery
        Inherits RibbonContainerItem

        Private m_List As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 140}
        Private m_MenuItems As RibbonItemCollection
        Private m_Selected As Integer = -1

        Public Event SelectedIndexChanged As EventHandler
        Public Event DropDown As EventHandler

        ''' <summary>
        ''' These three are only stored and do not change the plain drop-down list shown here, while
        ''' ComponentOne's gallery lays out its items from them.
        ''' </summary>
        Public Property ItemSize As Size
        Public Property Expanded As Boolean
        Public Property VisibleItems As Integer

        Public Sub New()
            m_MenuItems = New RibbonItemCollection(Me)
            Items.ItemFactory = Function() New RibbonGalleryItem()
            AddHandler m_List.SelectionChangeCommitted, Sub() SelectedIndex = m_List.SelectedIndex
            AddHandler m_List.DropDown, Sub()
                                            RaiseEvent DropDown(Me, EventArgs.Empty)
                                            ItemsChanged(Items)
                                        End Sub
        End Sub

        Public ReadOnly Property MenuItems As RibbonItemCollection
            Get
                Return m_MenuItems
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return m_Selected
            End Get
            Set(value As Integer)
                If value = m_Selected Then Return
                m_Selected = value
                If m_List.Items.Count = Items.Count Then m_List.SelectedIndex = value
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property SelectedItem As RibbonGalleryItem
            Get
                If m_Selected < 0 OrElse m_Selected >= Items.Count Then Return Nothing
                Return Items(m_Selected)
            End Get
            Set(value As RibbonGalleryItem)
                SelectedIndex = Items.IndexOf(value)
            End Set
        End Property

        Protected Overrides Function CreateView() As Control
            Dim f As FlowLayoutPanel = NewFlow()
            f.Controls.Add(New Label With {.Text = Text, .AutoSize = True, .Anchor = AnchorStyles.Left})
            f.Controls.Add(m_List)
            Dim more As New Button With {.Text = "…", .Width = 22, .FlatStyle = FlatStyle.Flat}
            AddHandler more.Click, Sub()
                                       RaiseEvent DropDown(Me, EventArgs.Empty)
                                       Dim m As New ContextMenuStrip()
                                       FillMenu(m.Items, m_MenuItems)
                                       m.Show(more, 0, more.Height)
                                   End Sub
            f.Controls.Add(more)
            Return f
        End Function

        Protected Overrides Sub UpdateView()
            If m_View IsNot Nothing Then
                m_View.Controls(0).Text = Text
                m_View.Enabled = Enabled
                m_View.Visible = Visible
            End If
        End Sub

        Friend Overrides Sub ItemsChanged(items As RibbonItemCollection)
            If items IsNot Me.Items Then Return
            m_List.Items.Clear()
            For Each it As RibbonItem In Me.Items
                m_List.Items.Add(If(it.Text, ""))
            Next
            If m_Selected >= Me.Items.Count Then m_Selected = -1
            If m_Selected >= 0 Then m_List.SelectedIndex = m_Selected
        End Sub
    End Class

    ''' <summary>
    ''' A list of colors. The Office palette holds the standard colors of an office suite's picker.
    ''' </summary>
    Public Class RibbonColorPalette
        Inherits List(Of Color)

        Public Property Name As String

        ''' <summary>
        ''' The argument only names the palette, since every value gives the same twelve colors
        ''' here, unlike ComponentOne, where each palette has its own colors.
        ''' </summary>
        Public Shared Function GetColorPalette(p As OfficeColorPalette) As RibbonColorPalette
            Dim r As New RibbonColorPalette With {.Name = p.ToString()}
            For Each c As String In New String() {"C00000", "FF0000", "FFC000", "FFFF00", "92D050", "00B050", "00B0F0", "0070C0", "002060", "7030A0", "808080", "404040"}
                r.Add(ColorTranslator.FromHtml("#" & c))
            Next
            Return r
        End Function

        Public Function Clone(name As String) As RibbonColorPalette
            Dim r As New RibbonColorPalette With {.Name = name}
            r.AddRange(Me)
            Return r
        End Function
    End Class

    ''' <summary>
    ''' Swatches of a palette. Picking one, or setting Color, raises SelectedColorChanged.
    ''' </summary>
    Public Class RibbonColorPickerItem
        Inherits RibbonItem

        Private m_Color As Color = Color.Empty

        Public Event SelectedColorChanged As EventHandler

        Public Property ColorsPerRow As Integer = 10
        ''' <summary>
        ''' ExpandColors, LargeButtons and OfficeColorPalette are only stored here. The swatches are
        ''' always 16-pixel buttons from Palette, whereas ComponentOne's picker uses these settings.
        ''' </summary>
        Public Property ExpandColors As Boolean
        Public Property LargeButtons As Boolean
        Public Property OfficeColorPalette As OfficeColorPalette
        Public Property Palette As RibbonColorPalette = RibbonColorPalette.GetColorPalette(OfficeColorPalette.Office)

        Public Property Color As Color
            Get
                Return m_Color
            End Get
            Set(value As Color)
                If value = m_Color Then Return
                m_Color = value
                RaiseEvent SelectedColorChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Private Function CreateSwatches(done As Action) As Control
            Dim f As New FlowLayoutPanel With {.Width = ColorsPerRow * 18 + 4, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .MaximumSize = New Size(ColorsPerRow * 18 + 4, 0)}
            For Each c As Color In Palette
                Dim col As Color = c
                Dim b As New Button With {.BackColor = c, .Size = New Size(16, 16), .Margin = New Padding(1), .FlatStyle = FlatStyle.Flat}
                AddHandler b.Click, Sub()
                                        Me.Color = col
                                        If done IsNot Nothing Then done()
                                    End Sub
                f.Controls.Add(b)
            Next
            Return f
        End Function

        Protected Overrides Function CreateView() As Control
            Return CreateSwatches(Nothing)
        End Function

        Friend Overrides Function CreateMenuItem() As ToolStripItem
            Dim h As ToolStripControlHost = Nothing
            h = New ToolStripControlHost(CreateSwatches(Sub()
                                                             If h.Owner IsNot Nothing Then h.Owner.Hide()
                                                         End Sub))
            Return h
        End Function
    End Class

    ''' <summary>
    ''' The drop-down menu behind the ribbon's first button: commands on the left, the recent list on
    ''' the right.
    ''' </summary>
    Public Class RibbonApplicationMenu
        Inherits RibbonItem

        Private m_Left As RibbonItemCollection
        Private m_Right As RibbonItemCollection

        Public Sub New()
            m_Left = New RibbonItemCollection(Me)
            m_Right = New RibbonItemCollection(Me)
        End Sub

        Public ReadOnly Property LeftPaneItems As RibbonItemCollection
            Get
                Return m_Left
            End Get
        End Property

        Public ReadOnly Property RightPaneItems As RibbonItemCollection
            Get
                Return m_Right
            End Get
        End Property

        Friend Overrides ReadOnly Property ChildItems As IList(Of RibbonItem)
            Get
                Dim l As New List(Of RibbonItem)(m_Left)
                l.AddRange(m_Right)
                Return l
            End Get
        End Property

        Friend Overrides Function CreateMenuItem() As ToolStripItem
            Dim m As New ToolStripMenuItem(If(String.IsNullOrEmpty(Text), "File", Text))
            m.DropDownItems.Add("-")
            AddHandler m.DropDownOpening, Sub()
                                              m.DropDownItems.Clear()
                                              FillMenu(m.DropDownItems, m_Left)
                                              If m_Right.Count > 0 Then m.DropDownItems.Add(New ToolStripSeparator())
                                              FillMenu(m.DropDownItems, m_Right)
                                          End Sub
            Return m
        End Function
    End Class

    ''' <summary>
    ''' The ribbon: a menu strip (application menu and config tool bar) over one page per tab.
    ''' Its accessible children are the items by name; their default action selects a tab, clicks
    ''' a button or opens a menu.
    ''' </summary>
    Public Class C1Ribbon
        Inherits Control
        Implements ISupportInitialize, IRibbonContainer

        Private m_Tabs As RibbonItemCollection
        Private m_Strip As New MenuStrip With {.Dock = DockStyle.Top}
        Private m_Pages As New TabControl With {.Dock = DockStyle.Fill}

        Public Property AutoSizeElement As C1.Framework.AutoSizeElement
        Public Property VisualStyle As VisualStyle
        Public Property QatHolder As RibbonQat
        Public Property TopToolBarHolder As RibbonTopToolBar
        Public Property BottomToolBarHolder As RibbonBottomToolBar
        Public Property ApplicationMenuHolder As RibbonApplicationMenu
        Public Property ConfigToolBarHolder As RibbonConfigToolBar

        Public Sub New()
            m_Tabs = New RibbonItemCollection(Me)
            Dock = DockStyle.Top
            Controls.Add(m_Pages)
            Controls.Add(m_Strip)
        End Sub

        Public ReadOnly Property Tabs As RibbonItemCollection
            Get
                Return m_Tabs
            End Get
        End Property

        ''' <summary>
        ''' The ribbon is as high as its groups need, whatever height it is given.
        ''' </summary>
        Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
            MyBase.SetBoundsCore(x, y, width, Math.Max(height, 170), specified)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            m_Strip.Items.Clear()
            For Each holder As RibbonItem In New RibbonItem() {ApplicationMenuHolder, ConfigToolBarHolder}
                If holder IsNot Nothing Then holder.Parent = Me
            Next
            If ApplicationMenuHolder IsNot Nothing Then m_Strip.Items.Add(ApplicationMenuHolder.CreateMenuItem())
            If ConfigToolBarHolder IsNot Nothing Then
                For Each it As RibbonItem In ConfigToolBarHolder.Items
                    Dim m As ToolStripItem = it.CreateMenuItem()
                    m.Alignment = ToolStripItemAlignment.Right
                    m_Strip.Items.Add(m)
                Next
            End If
            ItemsChanged(m_Tabs)
        End Sub

        Private Sub ItemsChanged(items As RibbonItemCollection) Implements IRibbonContainer.ItemsChanged
            m_Pages.TabPages.Clear()
            For Each t As RibbonItem In m_Tabs
                m_Pages.TabPages.Add(DirectCast(t.GetView(), TabPage))
            Next
        End Sub

        Friend Sub SelectTab(t As RibbonTab)
            m_Pages.SelectedTab = DirectCast(t.GetView(), TabPage)
        End Sub

        Protected Overrides Function CreateAccessibilityInstance() As AccessibleObject
            Dim root As New List(Of RibbonItem)(m_Tabs)
            If ApplicationMenuHolder IsNot Nothing Then root.Add(ApplicationMenuHolder)
            If ConfigToolBarHolder IsNot Nothing Then root.Add(ConfigToolBarHolder)
            Return New RibbonAccessibleObject(Name, Nothing, root)
        End Function
    End Class

    Friend Class RibbonAccessibleObject
        Inherits AccessibleObject

        Private m_Name As String
        Private m_Item As RibbonItem
        Private m_Children As IList(Of RibbonItem)

        Public Sub New(name As String, item As RibbonItem, children As IList(Of RibbonItem))
            m_Name = name
            m_Item = item
            m_Children = children
        End Sub

        Public Overrides Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
            End Set
        End Property

        Public Overrides Function GetChildCount() As Integer
            Return m_Children.Count
        End Function

        Public Overrides Function GetChild(index As Integer) As AccessibleObject
            Dim it As RibbonItem = m_Children(index)
            Return New RibbonAccessibleObject(it.Name, it, it.ChildItems)
        End Function

        Public Overrides Sub DoDefaultAction()
            If m_Item IsNot Nothing Then m_Item.PerformClick()
        End Sub
    End Class

    ''' <summary>
    ''' A status bar: the left items from the left, the right items from the right.
    ''' </summary>
    Public Class C1StatusBar
        Inherits Control
        Implements ISupportInitialize, IRibbonContainer

        Private m_Left As RibbonItemCollection
        Private m_Right As RibbonItemCollection
        Private m_LeftFlow As FlowLayoutPanel = NewFlow()
        Private m_RightFlow As FlowLayoutPanel = NewFlow()

        Public Property AutoSizeElement As C1.Framework.AutoSizeElement
        Public Property VisualStyle As VisualStyle

        Public Sub New()
            m_Left = New RibbonItemCollection(Me)
            m_Right = New RibbonItemCollection(Me)
            Dock = DockStyle.Bottom
            Height = 28
            m_LeftFlow.Dock = DockStyle.Left
            m_RightFlow.Dock = DockStyle.Right
            Controls.Add(m_LeftFlow)
            Controls.Add(m_RightFlow)
        End Sub

        Public ReadOnly Property LeftPaneItems As RibbonItemCollection
            Get
                Return m_Left
            End Get
        End Property

        Public ReadOnly Property RightPaneItems As RibbonItemCollection
            Get
                Return m_Right
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Private Sub ItemsChanged(items As RibbonItemCollection) Implements IRibbonContainer.ItemsChanged
            Fill(If(items Is m_Left, m_LeftFlow, m_RightFlow), items)
        End Sub
    End Class

End Namespace
