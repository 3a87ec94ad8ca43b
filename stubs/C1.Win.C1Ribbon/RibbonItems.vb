' Stand-in for the ComponentOne ribbon (C1.Win.C1Ribbon, not served): the item types the designer uses, drawn with plain WinForms controls.
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Namespace C1.Framework
    Public Enum AutoSizeElement
        None
        Width
        Height
        Both
    End Enum
End Namespace

Namespace C1.Win.C1Input
    ''' <summary>
    ''' In this stub C1NumericEdit is a plain WinForms NumericUpDown with a Decimal Value and
    ''' up/down buttons. ComponentOne's C1NumericEdit is a text-box-based input control with its own
    ''' formatting and value properties, so only members that NumericUpDown happens to share are
    ''' available here.
    ''' </summary>
    Public Class C1NumericEdit
        Inherits NumericUpDown
    End Class
End Namespace

Namespace C1.Win.C1Ribbon

    ''' <summary>
    ''' This stub defines only Custom and Office2007Blue, while ComponentOne's VisualStyle offers
    ''' further Office styles. Here no value changes how items look, because every item is drawn as
    ''' an ordinary WinForms control.
    ''' </summary>
    Public Enum VisualStyle
        Custom
        Office2007Blue
    End Enum

    Public Enum SupportedGroupSizing
        None
        TextAlwaysVisible
        LargeImageOnly
    End Enum

    Public Enum TextImageRelation
        ImageBeforeText
        ImageAboveText
    End Enum

    Public Enum OfficeColorPalette
        Office
        Office2007
    End Enum

    Public Enum RibbonComboBoxStyle
        DropDown
        DropDownList
    End Enum

    Public Enum ComboBoxAutoCompleteMode
        None
        Suggest
        Append
        SuggestAppend
    End Enum

    ''' <summary>
    ''' Base of every ribbon element. Each item draws itself once as a control (View) where it sits
    ''' in a group, tool bar or status bar, and as a fresh ToolStripItem each time a menu opens.
    ''' </summary>
    <ToolboxItem(False)>
    Public Class RibbonItem
        Inherits Component

        Private m_Name As String
        Private m_Text As String
        Private m_Enabled As Boolean = True
        Private m_Visible As Boolean = True
        Protected m_View As Control

        Friend Parent As Object

        Public Property Tag As Object
        Public Property ToolTip As String
        Public Property SmallImage As Image
        Public Property LargeImage As Image
        Public Property SupportedGroupSizing As SupportedGroupSizing
        Public Property TextImageRelation As TextImageRelation
        Public Property Description As String

        Public Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
                m_Name = value
            End Set
        End Property

        Public Overridable Property Text As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = value
                UpdateView()
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return m_Enabled
            End Get
            Set(value As Boolean)
                m_Enabled = value
                UpdateView()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set(value As Boolean)
                m_Visible = value
                UpdateView()
            End Set
        End Property

        ''' <summary>
        ''' The ribbon this item is placed on, found through its containers.
        ''' </summary>
        Public ReadOnly Property Ribbon As C1Ribbon
            Get
                Dim p As Object = Parent
                While p IsNot Nothing
                    If TypeOf p Is C1Ribbon Then Return p
                    p = DirectCast(p, RibbonItem).Parent
                End While
                Return Nothing
            End Get
        End Property

        Public Function GetView() As Control
            If m_View Is Nothing Then
                m_View = CreateView()
                UpdateView()
            End If
            Return m_View
        End Function

        Protected Overridable Function CreateView() As Control
            Dim b As New Button With {.AutoSize = True, .FlatStyle = FlatStyle.Flat, .Image = If(SmallImage, LargeImage), .TextImageRelation = If(TextImageRelation = TextImageRelation.ImageAboveText, Windows.Forms.TextImageRelation.ImageAboveText, Windows.Forms.TextImageRelation.ImageBeforeText)}
            AddHandler b.Click, Sub() PerformClick()
            Return b
        End Function

        Protected Overridable Sub UpdateView()
            If m_View IsNot Nothing Then
                If Not TypeOf m_View Is ComboBox Then m_View.Text = m_Text
                m_View.Enabled = m_Enabled
                m_View.Visible = m_Visible
            End If
        End Sub

        Friend Overridable Function CreateMenuItem() As ToolStripItem
            Dim m As New ToolStripMenuItem(m_Text, SmallImage) With {.Enabled = m_Enabled, .Visible = m_Visible, .ToolTipText = ToolTip}
            AddHandler m.Click, Sub() PerformClick()
            Return m
        End Function

        ''' <summary>
        ''' What a click, or the accessible default action, does.
        ''' </summary>
        Friend Overridable Sub PerformClick()
        End Sub

        Friend Overridable ReadOnly Property ChildItems As IList(Of RibbonItem)
            Get
                Return New RibbonItem() {}
            End Get
        End Property

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso m_View IsNot Nothing Then m_View.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' Items of a container. Changes are reported to the owner, which lays its view out again.
    ''' </summary>
    Public Class RibbonItemCollection
        Inherits Collection(Of RibbonItem)

        Private m_Owner As Object

        Public Sub New(owner As Object)
            m_Owner = owner
        End Sub

        Friend ItemFactory As Func(Of RibbonItem) = Function() New RibbonButton()

        Public Overloads Function Add(text As String) As RibbonItem
            Dim b As RibbonItem = ItemFactory()
            b.Text = text
            Add(b)
            Return b
        End Function

        Public Sub ClearAndDisposeItems()
            Dim items As New List(Of RibbonItem)(Me)
            Clear()
            For Each it As RibbonItem In items
                it.Dispose()
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As RibbonItem)
            item.Parent = m_Owner
            MyBase.InsertItem(index, item)
            Changed()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            Changed()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            Changed()
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As RibbonItem)
            item.Parent = m_Owner
            MyBase.SetItem(index, item)
            Changed()
        End Sub

        Private Sub Changed()
            If TypeOf m_Owner Is IRibbonContainer Then DirectCast(m_Owner, IRibbonContainer).ItemsChanged(Me)
        End Sub
    End Class

    Friend Interface IRibbonContainer
        Sub ItemsChanged(items As RibbonItemCollection)
    End Interface

    Friend Module RibbonLayout
        ''' <summary>
        ''' Puts the views of the items into a panel, in order.
        ''' </summary>
        Public Sub Fill(panel As Control, items As IEnumerable(Of RibbonItem))
            panel.SuspendLayout()
            panel.Controls.Clear()
            For Each it As RibbonItem In items
                panel.Controls.Add(it.GetView())
            Next
            panel.ResumeLayout()
        End Sub

        Public Sub FillMenu(dst As ToolStripItemCollection, items As IEnumerable(Of RibbonItem))
            For Each it As RibbonItem In items
                dst.Add(it.CreateMenuItem())
            Next
        End Sub

        Public Function NewFlow() As FlowLayoutPanel
            Return New FlowLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = False, .Margin = New Padding(1)}
        End Function
    End Module

    ''' <summary>
    ''' An item that holds other items and shows them side by side.
    ''' </summary>
    Public MustInherit Class RibbonContainerItem
        Inherits RibbonItem
        Implements IRibbonContainer

        Private m_Items As RibbonItemCollection

        Public Sub New()
            m_Items = New RibbonItemCollection(Me)
        End Sub

        Public ReadOnly Property Items As RibbonItemCollection
            Get
                Return m_Items
            End Get
        End Property

        Friend Overrides ReadOnly Property ChildItems As IList(Of RibbonItem)
            Get
                Return m_Items
            End Get
        End Property

        Protected Overrides Function CreateView() As Control
            Dim f As FlowLayoutPanel = NewFlow()
            Fill(f, m_Items)
            Return f
        End Function

        Friend Overridable Sub ItemsChanged(items As RibbonItemCollection) Implements IRibbonContainer.ItemsChanged
            If m_View IsNot Nothing Then Fill(m_View, m_Items)
        End Sub
    End Class

    Public Class RibbonToolBar
        Inherits RibbonContainerItem
    End Class

    Public Class RibbonConfigToolBar
        Inherits RibbonContainerItem
    End Class

    Public Class RibbonQat
        Inherits RibbonContainerItem
        Public Property BelowRibbon As Boolean
    End Class

    Public Class RibbonTopToolBar
        Inherits RibbonContainerItem
    End Class

    Public Class RibbonBottomToolBar
        Inherits RibbonContainerItem
    End Class

    Public Class RibbonGroup
        Inherits RibbonContainerItem

        Private m_Flow As FlowLayoutPanel

        Public Property Image As Image

        Protected Overrides Function CreateView() As Control
            Dim g As New GroupBox With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(2), .Text = Text}
            m_Flow = NewFlow()
            m_Flow.FlowDirection = FlowDirection.TopDown
            m_Flow.WrapContents = True
            m_Flow.MaximumSize = New Size(0, 84)
            m_Flow.Dock = DockStyle.Fill
            Fill(m_Flow, Items)
            g.Controls.Add(m_Flow)
            Return g
        End Function

        Friend Overrides Sub ItemsChanged(items As RibbonItemCollection)
            If m_Flow IsNot Nothing Then Fill(m_Flow, Me.Items)
        End Sub
    End Class

    Public Class RibbonTab
        Inherits RibbonItem
        Implements IRibbonContainer

        Private m_Groups As RibbonItemCollection
        Private m_Flow As FlowLayoutPanel

        Public Sub New()
            m_Groups = New RibbonItemCollection(Me)
        End Sub

        Public ReadOnly Property Groups As RibbonItemCollection
            Get
                Return m_Groups
            End Get
        End Property

        Friend Overrides ReadOnly Property ChildItems As IList(Of RibbonItem)
            Get
                Return m_Groups
            End Get
        End Property

        Protected Overrides Function CreateView() As Control
            Dim p As New TabPage()
            m_Flow = NewFlow()
            m_Flow.AutoSize = False
            m_Flow.Dock = DockStyle.Fill
            m_Flow.AutoScroll = True
            Fill(m_Flow, m_Groups)
            p.Controls.Add(m_Flow)
            Return p
        End Function

        Protected Overrides Sub UpdateView()
            If m_View IsNot Nothing Then
                m_View.Text = Text
                m_View.Enabled = Enabled
            End If
        End Sub

        Friend Overrides Sub PerformClick()
            Dim r As C1Ribbon = Ribbon
            If r IsNot Nothing Then r.SelectTab(Me)
        End Sub

        Private Sub ItemsChanged(items As RibbonItemCollection) Implements IRibbonContainer.ItemsChanged
            If m_Flow IsNot Nothing Then Fill(m_Flow, m_Groups)
        End Sub
    End Class

    Public Class RibbonButton
        Inherits RibbonItem

        Public Event Click As EventHandler

        Friend Overrides Sub PerformClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class RibbonSeparator
        Inherits RibbonItem

        Protected Overrides Function CreateView() As Control
            Return New Label With {.Width = 2, .Height = 60, .BorderStyle = BorderStyle.Fixed3D}
        End Function

        Friend Overrides Function CreateMenuItem() As ToolStripItem
            Return New ToolStripSeparator()
        End Function
    End Class

    Public Class RibbonLabel
        Inherits RibbonItem

        Protected Overrides Function CreateView() As Control
            Return New Label With {.AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft, .Image = SmallImage, .ImageAlign = ContentAlignment.MiddleLeft}
        End Function
    End Class

    ''' <summary>
    ''' A button that holds a sub menu: a click raises Click, the arrow beside it drops the items.
    ''' </summary>
    Public Class RibbonSplitButton
        Inherits RibbonButton
        Implements IRibbonContainer

        Private m_Items As RibbonItemCollection

        Public Event DropDown As EventHandler

        Public Sub New()
            m_Items = New RibbonItemCollection(Me)
        End Sub

        Public ReadOnly Property Items As RibbonItemCollection
            Get
                Return m_Items
            End Get
        End Property

        Friend Overrides ReadOnly Property ChildItems As IList(Of RibbonItem)
            Get
                Return m_Items
            End Get
        End Property

        Protected Overrides Function CreateView() As Control
            Dim f As FlowLayoutPanel = NewFlow()
            Dim b As Control = MyBase.CreateView()
            Dim arrow As New Button With {.Text = "▾", .Width = 18, .FlatStyle = FlatStyle.Flat}
            AddHandler arrow.Click, Sub()
                                        RaiseEvent DropDown(Me, EventArgs.Empty)
                                        Dim m As New ContextMenuStrip()
                                        FillMenu(m.Items, m_Items)
                                        m.Show(arrow, 0, arrow.Height)
                                    End Sub
            f.Controls.Add(b)
            f.Controls.Add(arrow)
            Return f
        End Function

        Protected Overrides Sub UpdateView()
            If m_View IsNot Nothing Then
                m_View.Controls(0).Text = Text
                m_View.Enabled = Enabled
                m_View.Visible = Visible
            End If
        End Sub

        Friend Overrides Function CreateMenuItem() As ToolStripItem
            Dim m As ToolStripMenuItem = MyBase.CreateMenuItem()
            FillMenu(m.DropDownItems, m_Items)
            Return m
        End Function

        Private Sub ItemsChanged(items As RibbonItemCollection) Implements IRibbonContainer.ItemsChanged
        End Sub
    End Class

    ''' <summary>
    ''' A button that drops its items as a menu. DropDown is raised first, so handlers can fill it.
    ''' </summary>
    Public Class RibbonMenu
        Inherits RibbonItem
        Implements IRibbonContainer

        Private m_Items As RibbonItemCollection
        Private m_Strip As ContextMenuStrip

        Public Event DropDown As EventHandler

        Public Sub New()
            m_Items = New RibbonItemCollection(Me)
        End Sub

        Public ReadOnly Property Items As RibbonItemCollection
            Get
                Return m_Items
            End Get
        End Property

        Friend Overrides ReadOnly Property ChildItems As IList(Of RibbonItem)
            Get
                Return m_Items
            End Get
        End Property

        Friend Overrides Sub PerformClick()
            RaiseEvent DropDown(Me, EventArgs.Empty)
            If m_Strip IsNot Nothing Then m_Strip.Dispose()
            m_Strip = New ContextMenuStrip()
            FillMenu(m_Strip.Items, m_Items)
            Dim v As Control = GetView()
            If v.IsHandleCreated Then m_Strip.Show(v, 0, v.Height)
        End Sub

        Friend Overrides Function CreateMenuItem() As ToolStripItem
            Dim m As New ToolStripMenuItem(Text, SmallImage) With {.Enabled = Enabled}
            m.DropDownItems.Add("-")
            AddHandler m.DropDownOpening, Sub()
                                              RaiseEvent DropDown(Me, EventArgs.Empty)
                                              m.DropDownItems.Clear()
                                              FillMenu(m.DropDownItems, m_Items)
                                          End Sub
            Return m
        End Function

        Private Sub ItemsChanged(items As RibbonItemCollection) Implements IRibbonContainer.ItemsChanged
        End Sub
    End Class

    ''' <summary>
    ''' A button that stays down. PressedChanged is raised on every change, by a click or by code.
    ''' Pressing one button of a ToggleGroupName releases the others of that name beside it.
    ''' </summary>
    Public Class RibbonToggleButton
        Inherits RibbonItem

        Private m_Pressed As Boolean

        Public Event PressedChanged As EventHandler

        Public Property CanDepress As Boolean = True
        Public Property ToggleGroupName As String

        Public Property Pressed As Boolean
            Get
                Return m_Pressed
            End Get
            Set(value As Boolean)
                If value = m_Pressed Then Return
                m_Pressed = value
                If value AndAlso Not String.IsNullOrEmpty(ToggleGroupName) AndAlso TypeOf Parent Is RibbonItem Then
                    For Each it As RibbonItem In DirectCast(Parent, RibbonItem).ChildItems
                        Dim t As RibbonToggleButton = TryCast(it, RibbonToggleButton)
                        If t IsNot Nothing AndAlso t IsNot Me AndAlso t.ToggleGroupName = ToggleGroupName Then t.Pressed = False
                    Next
                End If
                UpdateView()
                RaiseEvent PressedChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Protected Overrides Function CreateView() As Control
            Dim c As New CheckBox With {.Appearance = Appearance.Button, .AutoSize = True, .FlatStyle = FlatStyle.Flat, .Image = SmallImage, .AutoCheck = False}
            AddHandler c.Click, Sub() PerformClick()
            Return c
        End Function

        Protected Overrides Sub UpdateView()
            MyBase.UpdateView()
            If m_View IsNot Nothing Then DirectCast(m_View, CheckBox).Checked = m_Pressed
        End Sub

        Friend Overrides Function CreateMenuItem() As ToolStripItem
            Dim m As ToolStripMenuItem = MyBase.CreateMenuItem()
            m.Checked = m_Pressed
            Return m
        End Function

        Friend Overrides Sub PerformClick()
            If m_Pressed AndAlso Not CanDepress Then Return
            Pressed = Not m_Pressed
        End Sub
    End Class

    Public Class RibbonCheckBox
        Inherits RibbonItem

        Private m_Checked As Boolean

        Public Event CheckedChanged As EventHandler

        Public Property Checked As Boolean
            Get
                Return m_Checked
            End Get
            Set(value As Boolean)
                If value = m_Checked Then Return
                m_Checked = value
                UpdateView()
                RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Protected Overrides Function CreateView() As Control
            Dim c As New CheckBox With {.AutoSize = True, .AutoCheck = False}
            AddHandler c.Click, Sub() PerformClick()
            Return c
        End Function

        Protected Overrides Sub UpdateView()
            MyBase.UpdateView()
            If m_View IsNot Nothing Then DirectCast(m_View, CheckBox).Checked = m_Checked
        End Sub

        Friend Overrides Sub PerformClick()
            Checked = Not m_Checked
        End Sub
    End Class

    Public Class RibbonListItem
        Inherits RibbonContainerItem

        Public Event Click As EventHandler

        Friend Overrides Function CreateMenuItem() As ToolStripItem
            Dim text As String = Me.Text
            If Items.Count > 0 Then text = Items(0).Text
            Dim m As New ToolStripMenuItem(text) With {.ToolTipText = If(Items.Count > 0, Items(0).ToolTip, ToolTip)}
            AddHandler m.Click, Sub() PerformClick()
            Return m
        End Function

        Friend Overrides Sub PerformClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' Hosts any control in a group or menu.
    ''' </summary>
    Public Class RibbonControlHost
        Inherits RibbonItem

        Private m_Control As Control

        Public Sub New(c As Control)
            m_Control = c
        End Sub

        Public ReadOnly Property Control As Control
            Get
                Return m_Control
            End Get
        End Property

        Public Property Width As Integer
            Get
                Return m_Control.Width
            End Get
            Set(value As Integer)
                m_Control.Width = value
            End Set
        End Property

        Public Property Font As Font
            Get
                Return m_Control.Font
            End Get
            Set(value As Font)
                m_Control.Font = value
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return m_Control.ForeColor
            End Get
            Set(value As Color)
                m_Control.ForeColor = value
            End Set
        End Property

        Public Property BackColor As Color
            Get
                Return m_Control.BackColor
            End Get
            Set(value As Color)
                m_Control.BackColor = value
            End Set
        End Property

        Protected Overrides Function CreateView() As Control
            Return m_Control
        End Function

        Protected Overrides Sub UpdateView()
            If m_View IsNot Nothing Then
                m_View.Enabled = Enabled
                m_View.Visible = Visible
            End If
        End Sub

        Friend Overrides Function CreateMenuItem() As ToolStripItem
            Return New ToolStripControlHost(m_Control) With {.Enabled = Enabled}
        End Function
    End Class

    Public Class RibbonTrackBar
        Inherits RibbonItem

        Private m_Bar As New TrackBar With {.AutoSize = False, .Height = 24, .Width = 120, .TickStyle = TickStyle.None}

        Public Event ValueChanged As EventHandler

        Public Sub New()
            AddHandler m_Bar.ValueChanged, Sub() RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Sub

        Public Property Minimum As Integer
            Get
                Return m_Bar.Minimum
            End Get
            Set(value As Integer)
                m_Bar.Minimum = value
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return m_Bar.Maximum
            End Get
            Set(value As Integer)
                m_Bar.Maximum = value
            End Set
        End Property

        Public Property Value As Integer
            Get
                Return m_Bar.Value
            End Get
            Set(value As Integer)
                m_Bar.Value = value
            End Set
        End Property

        Public Property StepFrequency As Integer
            Get
                Return m_Bar.SmallChange
            End Get
            Set(value As Integer)
                m_Bar.SmallChange = value
            End Set
        End Property

        Public Property TickFrequency As Integer
            Get
                Return m_Bar.TickFrequency
            End Get
            Set(value As Integer)
                m_Bar.TickFrequency = value
            End Set
        End Property

        Protected Overrides Function CreateView() As Control
            Return m_Bar
        End Function

        Protected Overrides Sub UpdateView()
            If m_View IsNot Nothing Then m_View.Enabled = Enabled
        End Sub
    End Class

End Namespace
