Imports GraphicsEngine

''' <summary>
''' The preview surface the renderer draws into through its window handle. It takes the focus on
''' a click so the editor gets the keys.
''' </summary>
Public Class UIRenderTarget
    Inherits Control

    Public Sub New()
        SetStyle(ControlStyles.Selectable, True)
        SetStyle(ControlStyles.Opaque, True)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        Focus()
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Return True
    End Function
End Class

''' <summary>
''' The scrolling panel that holds the layers list.
''' </summary>
Public Class UIObjectPanel
    Inherits Panel
End Class

''' <summary>
''' The layers panel: each layer of the composition, with its objects indented below it. A click
''' selects the row; SelectedLayerChanged and SelectedObjectChanged report it.
''' </summary>
Public Class UIObjectList
    Inherits ListBox

    Private m_Composition As GraphicsComposition
    Private m_Rows As New List(Of GraphicsObject)
    Private m_Updating As Boolean

    Public Event SelectedObjectChanged(sender As Object, e As EventArgs)

    Public Sub New()
        IntegralHeight = False
    End Sub

    Public Property Composition As GraphicsComposition
        Get
            Return m_Composition
        End Get
        Set(value As GraphicsComposition)
            m_Composition = value
            RefreshList()
            If Items.Count > 0 Then SelectedIndex = 0
        End Set
    End Property

    ''' <summary>
    ''' Lists the layers (top first) and their objects again, keeping the selected row.
    ''' </summary>
    Public Sub RefreshList()
        Dim sel As GraphicsObject = GetSelectedObject()
        m_Updating = True
        BeginUpdate()
        Items.Clear()
        m_Rows.Clear()
        If m_Composition IsNot Nothing Then
            For Each o As GraphicsObject In m_Composition.Objects.Reverse()
                m_Rows.Add(o)
                Items.Add(o.Name)
                Dim l As LayerObject = TryCast(o, LayerObject)
                If l IsNot Nothing Then
                    For Each c As GraphicsObject In l.Composition.Objects.Reverse()
                        m_Rows.Add(c)
                        Items.Add("    " & c.Name)
                    Next
                End If
            Next
        End If
        If sel IsNot Nothing AndAlso m_Rows.Contains(sel) Then SelectedIndex = m_Rows.IndexOf(sel)
        EndUpdate()
        m_Updating = False
    End Sub

    ''' <summary>
    ''' Drops the selection to the first layer.
    ''' </summary>
    Public Sub Clear()
        Composition = m_Composition
    End Sub

    Public Function GetSelectedObject() As GraphicsObject
        If SelectedIndex < 0 OrElse SelectedIndex >= m_Rows.Count Then Return Nothing
        Return m_Rows(SelectedIndex)
    End Function

    Public Sub SelectObject(o As GraphicsObject)
        Dim i As Integer = m_Rows.IndexOf(o)
        If i >= 0 AndAlso i <> SelectedIndex Then
            m_Updating = True
            SelectedIndex = i
            m_Updating = False
        End If
    End Sub

    ''' <summary>
    ''' The selected layer, or the layer of the selected object; the first layer when nothing is
    ''' selected.
    ''' </summary>
    Public Function GetFirstSelectedLayer() As LayerObject
        Dim o As GraphicsObject = GetSelectedObject()
        If TypeOf o Is LayerObject Then Return o
        If o IsNot Nothing AndAlso TypeOf o.OwnerComposition Is GraphicsCompositionLayer Then Return DirectCast(o.OwnerComposition, GraphicsCompositionLayer).GetOwner()
        If m_Composition IsNot Nothing Then
            For Each l As GraphicsObject In m_Composition.Objects.Reverse()
                If TypeOf l Is LayerObject Then Return l
            Next
        End If
        Return Nothing
    End Function

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        If Not m_Updating Then RaiseEvent SelectedObjectChanged(Me, EventArgs.Empty)
    End Sub
End Class

''' <summary>
''' Font family box: the display names of the device's fonts.
''' </summary>
Public Class UIFontComboBox
    Inherits ComboBox

    Private m_List As GraphicsFontDisplayList

    Public Sub Init(list As GraphicsFontDisplayList)
        m_List = list
        Items.Clear()
        For Each f As GraphicsFontBase In list.Fonts
            Items.Add(f.DisplayName)
        Next
    End Sub

    Public Function GetSelectedFont() As GraphicsFontBase
        Return GraphicsFontBase.GetFontByDisplayName(Text, m_List.Fonts)
    End Function
End Class

Public Class UIFontControlHost
    Inherits C1.Win.C1Ribbon.RibbonControlHost

    Public Sub New()
        MyBase.New(New UIFontComboBox() With {.Width = 160})
    End Sub
End Class

''' <summary>
''' A labelled number box whose value can also be dragged with the mouse. ValueChanged is raised
''' for user edits, BeginChange once before a drag or typed edit starts.
''' </summary>
Public Class UIDragNumberBox
    Inherits UserControl

    Public lblTitle As New Label With {.AutoSize = False, .Width = 16, .Dock = DockStyle.Left, .TextAlign = ContentAlignment.MiddleLeft, .Cursor = Cursors.SizeWE}
    Public txtValue As New TextBox With {.Dock = DockStyle.Fill}
    Private m_Value As Single
    Private m_DragX As Integer = -1
    Private m_Updating As Boolean

    Public Event ValueChanged(sender As Object, e As EventArgs)
    Public Event BeginChange(sender As Object, e As EventArgs)

    Public Sub New()
        Height = 22
        Width = 80
        Controls.Add(txtValue)
        Controls.Add(lblTitle)
        AddHandler lblTitle.MouseDown, Sub(s, e)
                                           m_DragX = e.X
                                           RaiseEvent BeginChange(Me, EventArgs.Empty)
                                       End Sub
        AddHandler lblTitle.MouseMove, Sub(s, e)
                                           If m_DragX >= 0 AndAlso e.X <> m_DragX Then
                                               SetFromUser(m_Value + (e.X - m_DragX))
                                               m_DragX = e.X
                                           End If
                                       End Sub
        AddHandler lblTitle.MouseUp, Sub() m_DragX = -1
        AddHandler txtValue.KeyDown, Sub(s, e)
                                         If e.KeyCode = Keys.Enter Then Commit()
                                     End Sub
        AddHandler txtValue.Leave, Sub() Commit()
    End Sub

    Private Sub Commit()
        Dim v As Single
        If Single.TryParse(txtValue.Text, v) AndAlso v <> m_Value Then
            RaiseEvent BeginChange(Me, EventArgs.Empty)
            SetFromUser(v)
        End If
    End Sub

    Private Sub SetFromUser(v As Single)
        Value = v
        RaiseEvent ValueChanged(Me, EventArgs.Empty)
    End Sub

    Public Property Label As String
        Get
            Return lblTitle.Text
        End Get
        Set(value As String)
            lblTitle.Text = value
        End Set
    End Property

    Public Property Value As Single
        Get
            Return m_Value
        End Get
        Set(value As Single)
            m_Value = value
            txtValue.Text = Math.Round(value, 2).ToString()
        End Set
    End Property
End Class

Public Class UIDragNumberBoxHost
    Inherits C1.Win.C1Ribbon.RibbonControlHost

    Public Sub New()
        MyBase.New(New UIDragNumberBox())
    End Sub

    Public Overrides Property Text As String
        Get
            Return DirectCast(Control, UIDragNumberBox).Label
        End Get
        Set(value As String)
            DirectCast(Control, UIDragNumberBox).Label = value
        End Set
    End Property
End Class

''' <summary>
''' A labelled track bar with its value beside it. ValueChanged is raised on every change,
''' BeginChange once when the user starts to drag.
''' </summary>
Public Class UITrackTextBar
    Inherits UserControl

    Public lblTitle As New Label With {.AutoSize = False, .Width = 80, .Dock = DockStyle.Left, .TextAlign = ContentAlignment.MiddleLeft}
    Public tbValue As New TrackBar With {.AutoSize = False, .Height = 24, .Dock = DockStyle.Fill, .TickStyle = TickStyle.None}
    Private lblValue As New Label With {.AutoSize = False, .Width = 32, .Dock = DockStyle.Right, .TextAlign = ContentAlignment.MiddleRight}

    Public Event ValueChanged(sender As Object, e As EventArgs)
    Public Event BeginChange(sender As Object, e As EventArgs)

    Public Sub New()
        Height = 26
        Width = 220
        Controls.Add(tbValue)
        Controls.Add(lblValue)
        Controls.Add(lblTitle)
        AddHandler tbValue.MouseDown, Sub() RaiseEvent BeginChange(Me, EventArgs.Empty)
        AddHandler tbValue.ValueChanged, Sub()
                                             lblValue.Text = tbValue.Value.ToString()
                                             RaiseEvent ValueChanged(Me, EventArgs.Empty)
                                         End Sub
    End Sub

    Public Property Label As String
        Get
            Return lblTitle.Text
        End Get
        Set(value As String)
            lblTitle.Text = value
        End Set
    End Property

    Public Property Minimum As Integer
        Get
            Return tbValue.Minimum
        End Get
        Set(value As Integer)
            tbValue.Minimum = value
        End Set
    End Property

    Public Property Maximum As Integer
        Get
            Return tbValue.Maximum
        End Get
        Set(value As Integer)
            tbValue.Maximum = value
        End Set
    End Property

    ''' <summary>
    ''' Values outside the range are clamped to it.
    ''' </summary>
    Public Property Value As Integer
        Get
            Return tbValue.Value
        End Get
        Set(value As Integer)
            tbValue.Value = Math.Max(tbValue.Minimum, Math.Min(tbValue.Maximum, value))
        End Set
    End Property
End Class

Public Class UITrackBarControlHost
    Inherits C1.Win.C1Ribbon.RibbonControlHost

    Public Sub New()
        MyBase.New(New UITrackTextBar())
    End Sub
End Class

''' <summary>
''' Gives a ribbon combo box a Value (its text) with a ValueChanged raised when the user commits
''' a choice or a typed value.
''' </summary>
Public Class RibbonComboWrapper
    Private WithEvents m_Combo As C1.Win.C1Ribbon.RibbonComboBox

    Public Event ValueChanged(sender As Object, e As EventArgs)

    Public Sub New(c As C1.Win.C1Ribbon.RibbonComboBox)
        m_Combo = c
    End Sub

    Public ReadOnly Property ComboBox As C1.Win.C1Ribbon.RibbonComboBox
        Get
            Return m_Combo
        End Get
    End Property

    Public Property Value As String
        Get
            Return m_Combo.Text
        End Get
        Set(value As String)
            m_Combo.Text = value
        End Set
    End Property

    Private Sub m_Combo_ChangeCommitted(sender As Object, e As EventArgs) Handles m_Combo.ChangeCommitted
        RaiseEvent ValueChanged(Me, e)
    End Sub
End Class

''' <summary>
''' Draws the tool strip flat on the designer's dark background, a checked tool highlighted.
''' </summary>
Public Class UITSRenderer
    Inherits ToolStripProfessionalRenderer

    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        Using b As New SolidBrush(e.ToolStrip.BackColor)
            e.Graphics.FillRectangle(b, e.AffectedBounds)
        End Using
    End Sub

    Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
    End Sub

    Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
        Dim b As ToolStripButton = TryCast(e.Item, ToolStripButton)
        If (b IsNot Nothing AndAlso b.Checked) OrElse e.Item.Selected Then
            Using br As New SolidBrush(Color.FromArgb(39, 90, 176))
                e.Graphics.FillRectangle(br, New Rectangle(Point.Empty, e.Item.Size))
            End Using
        End If
    End Sub
End Class

''' <summary>
''' One stop of a gradient: a position from 0 to 1 and its color.
''' </summary>
Public Class UIGradientItem
    Public Property Position As Single
    Public Property Color As Color

    Public Sub New(pos As Single, c As Color)
        Position = pos
        Color = c
    End Sub
End Class
