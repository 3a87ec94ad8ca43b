Imports GraphicsEngine

''' <summary>
''' Base of the designer's small dialogs: a dark form with a row of buttons at the bottom.
''' </summary>
Public Class UIDialogBase
    Inherits Form

    ''' <summary>
    ''' Bottom strip that holds the dialog buttons. Its FlowDirection is RightToLeft, so the first
    ''' button added sits at the far right and each later one lands to the left of it. With OK, then
    ''' Cancel, then Apply, the order on screen reads Apply, Cancel, OK.
    ''' </summary>
    Protected pBottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft, .BackColor = Color.FromArgb(26, 60, 117)}
    ''' <summary>
    ''' Two columns, so each AddRow call fills one row: its label goes in the left cell and its
    ''' control in the right.
    ''' </summary>
    Protected pContent As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(8), .AutoSize = True}

    ''' <summary>
    ''' Derived forms build their rows in field initializers. Those run after this constructor, so
    ''' pContent and pBottom already exist and rows appear in declaration order.
    ''' </summary>
    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.FromArgb(40, 81, 155)
        ForeColor = Color.White
        ClientSize = New Size(420, 240)
        ' pContent is added first and pBottom last. Docking is laid out from the back of the
        ' z-order, so the bottom strip claims its 40 pixels before the fill panel takes what
        ' remains.
        Controls.Add(pContent)
        Controls.Add(pBottom)
    End Sub

    Protected Function AddButton(text As String, result As DialogResult) As Button
        Dim b As New GraphicsUI.UIButton With {.Text = text, .DialogResult = result, .Size = New Size(80, 30), .BackColor = Color.FromArgb(26, 60, 117)}
        pBottom.Controls.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' Returns the same control it was given, so a field can be declared and placed in one
    ''' initializer. Every control gets the same 240-pixel width.
    ''' </summary>
    Protected Function AddRow(Of T As Control)(label As String, c As T) As T
        pContent.Controls.Add(New Label With {.Text = label, .AutoSize = True, .Anchor = AnchorStyles.Left})
        c.Width = 240
        pContent.Controls.Add(c)
        Return c
    End Function

    ''' <summary>
    ''' DropDownList limits the combo to its listed items, so its Text is always one of the names
    ''' put into it.
    ''' </summary>
    Protected Shared Function NewList() As ComboBox
        Return New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    End Function
End Class

''' <summary>
''' Asks for the format of a new document (or the new size of this one).
''' </summary>
Public Class frmNewDocument
    Inherits UIDialogBase

    Public cboFormat As ComboBox = AddRow("Format", NewList())

    Public Sub New()
        Text = "New"
        ClientSize = New Size(380, 110)
        AcceptButton = AddButton("OK", DialogResult.OK)
        CancelButton = AddButton("Cancel", DialogResult.Cancel)
        ' The current value and the fallback are the same enum member, so FullHD is shown whenever
        ' the combo is filled.
        UIHelper.FillComboFromEnum(cboFormat, GraphicsFormat.FullHD, GraphicsFormat.FullHD)
    End Sub
End Class

''' <summary>
''' Shows the log. The designer uses its default instance.
''' </summary>
Public Class frmLog
    Inherits UIDialogBase

    Public txtLog As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .WordWrap = False}

    Public Sub New()
        Text = "Log"
        FormBorderStyle = FormBorderStyle.Sizable
        ClientSize = New Size(700, 450)
        ' Spanning both columns lets the log use the full width instead of only the control column
        ' that AddRow would give it.
        pContent.Controls.Add(txtLog)
        pContent.SetColumnSpan(txtLog, 2)
        ' Turns off the auto-sizing set in the base, so the table keeps the size of the resizable
        ' form rather than growing with the text.
        pContent.AutoSize = False
        CancelButton = AddButton("Close", DialogResult.Cancel)
    End Sub
End Class

''' <summary>
''' The full color dialog around GraphicsUI's UIColorDialog. Apply raises ColorApplied with the
''' dialog still open; OK applies and closes.
''' </summary>
Public Class frmColorDialog
    Inherits UIDialogBase

    ''' <summary>
    ''' Holds the color and the recent-colors list; SelectedColor and RecentColors read and write it
    ''' directly.
    ''' </summary>
    Private m_Dialog As New GraphicsUI.UIColorDialog With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' Becomes True on the first Apply or OK and is never reset, so callers can tell after the
    ''' dialog closes whether any color was pushed out.
    ''' </summary>
    Private m_HasApplied As Boolean

    Public Event ColorApplied(sender As Object, e As EventArgs)

    Public Sub New()
        Text = "Colors"
        ' The extra 40 pixels make room for the bottom button strip under the color control.
        ClientSize = New Size(m_Dialog.Width, m_Dialog.Height + 40)
        Controls.Remove(pContent)
        Controls.Add(m_Dialog)
        ' Brings the fill-docked color control to the front so it is docked last and takes only
        ' the space above the button strip.
        m_Dialog.BringToFront()
        Dim ok As Button = AddButton("OK", DialogResult.OK)
        CancelButton = AddButton("Cancel", DialogResult.Cancel)
        Dim cmdApply As Button = AddButton("Apply", DialogResult.None)
        AddHandler cmdApply.Click, Sub() Apply()
        ' The Click handler runs before the OK result closes the form, so listeners get
        ' ColorApplied while the dialog is still open.
        AddHandler ok.Click, Sub() Apply()
    End Sub

    Public Sub Apply()
        m_HasApplied = True
        RaiseEvent ColorApplied(Me, EventArgs.Empty)
    End Sub

    Public ReadOnly Property HasApplied As Boolean
        Get
            Return m_HasApplied
        End Get
    End Property

    Public Property SelectedColor As Color
        Get
            Return m_Dialog.Color
        End Get
        Set(value As Color)
            m_Dialog.Color = value
        End Set
    End Property

    Public Property RecentColors As Color()
        Get
            Return m_Dialog.RecentColors
        End Get
        Set(value As Color())
            m_Dialog.RecentColors = value
        End Set
    End Property
End Class

''' <summary>
''' The stops of a gradient, drawn as a bar with a marker per stop. A click on a marker edits its
''' color; a click elsewhere adds a stop there.
''' </summary>
Public Class UIGradientStops
    Inherits Control

    ''' <summary>
    ''' The bar starts with two stops, white at 0 and black at 1, so the blend built in OnPaint
    ''' always has both ends.
    ''' </summary>
    Private m_Items As New List(Of UIGradientItem) From {New UIGradientItem(0, Color.White), New UIGradientItem(1, Color.Black)}

    Public Sub New()
        Height = 40
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
    End Sub

    Public ReadOnly Property Items As UIGradientItem()
        Get
            ' Builds a new array on each call, so adding to or removing from it leaves the stop
            ' list unchanged.
            Return m_Items.ToArray()
        End Get
    End Property

    Public Sub Add(item As UIGradientItem)
        m_Items.Add(item)
        ' Kept sorted by position, because OnPaint passes the colors and positions to the blend in
        ' list order.
        m_Items.Sort(Function(a, b) a.Position.CompareTo(b.Position))
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' The click's X is scaled by Width - 1 and clamped to 0..1. On a 201-pixel bar, a click at
        ' x = 50 gives 50/200 = 0.25.
        Dim pos As Single = Math.Max(0, Math.Min(1, e.X / CSng(Math.Max(1, Width - 1))))
        ' A stop is hit when it lies under 5 pixels from the click. With a stop at 0.25 on a
        ' 201-pixel bar, a click at x = 53 gives pos 0.265; 0.015 × 201 ≈ 3 is under 5, so that
        ' stop is edited. Find returns the first stop within range.
        Dim item As UIGradientItem = m_Items.Find(Function(i) Math.Abs(i.Position - pos) * Width < 5)
        Using d As New ColorDialog()
            d.Color = If(item Is Nothing, Color.Gray, item.Color)
            ' Cancelling returns inside the Using block, so the dialog is still disposed; no stop
            ' is added and the bar is not repainted.
            If d.ShowDialog() <> DialogResult.OK Then Return
            If item Is Nothing Then
                Add(New UIGradientItem(pos, d.Color))
            Else
                item.Color = d.Color
            End If
        End Using
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The bar stops 10 pixels above the bottom to leave room for the markers. Width is kept at
        ' least 1 so the brush never gets an empty rectangle.
        Dim r As New Rectangle(0, 0, Math.Max(1, Width), Height - 10)
        Using b As New Drawing2D.LinearGradientBrush(r, Color.White, Color.Black, 0.0F)
            Dim blend As New Drawing2D.ColorBlend(m_Items.Count)
            blend.Colors = m_Items.Select(Function(i) i.Color).ToArray()
            blend.Positions = m_Items.Select(Function(i) i.Position).ToArray()
            b.InterpolationColors = blend
            e.Graphics.FillRectangle(b, r)
        End Using
        For Each i As UIGradientItem In m_Items
            ' Uses the same Width - 1 scale as OnMouseDown, so each marker sits exactly where a
            ' click finds that stop.
            Dim x As Integer = CInt(i.Position * (Width - 1))
            e.Graphics.FillPolygon(Brushes.White, New Point() {New Point(x, Height - 10), New Point(x - 5, Height), New Point(x + 5, Height)})
        Next
    End Sub
End Class

''' <summary>
''' Edits a gradient: type, wrap, angle and stops. Apply and OK raise Applied.
''' </summary>
Public Class frmGradient
    Inherits UIDialogBase

    Public cboGradientType As ComboBox = AddRow("Type", NewList())
    Public cboWrap As ComboBox = AddRow("Wrap", NewList())
    ''' <summary>
    ''' Angle in whole degrees from 0 to 360, with a tick every 45 degrees.
    ''' </summary>
    Public tAngle As TrackBar = AddRow("Angle", New TrackBar With {.Minimum = 0, .Maximum = 360, .TickFrequency = 45})
    Public gStops As UIGradientStops = AddRow("Stops", New UIGradientStops())

    Public Event Applied(sender As Object, e As EventArgs)

    Public Sub New()
        Text = "Gradient"
        Dim ok As Button = AddButton("OK", DialogResult.OK)
        CancelButton = AddButton("Cancel", DialogResult.Cancel)
        Dim cmdApply As Button = AddButton("Apply", DialogResult.None)
        ' The handler runs before the OK result closes the form, so Applied is raised for OK as
        ' well as for Apply.
        AddHandler ok.Click, Sub() RaiseEvent Applied(Me, EventArgs.Empty)
        AddHandler cmdApply.Click, Sub() RaiseEvent Applied(Me, EventArgs.Empty)
    End Sub
End Class

''' <summary>
''' Edits a picture fill: source, size mode, wrap and scale. Apply and OK raise Applied.
''' </summary>
Public Class frmBitmap
    Inherits UIDialogBase

    Public txtSource As TextBox = AddRow("Source", New TextBox())
    Public cboSizeMode As ComboBox = AddRow("Size", NewList())
    Public cboWrapX As ComboBox = AddRow("Wrap X", NewList())
    Public cboWrapY As ComboBox = AddRow("Wrap Y", NewList())
    Public txtScaleX As TextBox = AddRow("Scale X", New TextBox())
    Public txtScaleY As TextBox = AddRow("Scale Y", New TextBox())

    Public Event Applied(sender As Object, e As EventArgs)

    Public Sub New()
        Text = "Picture"
        Dim ok As Button = AddButton("OK", DialogResult.OK)
        CancelButton = AddButton("Cancel", DialogResult.Cancel)
        Dim cmdApply As Button = AddButton("Apply", DialogResult.None)
        ' Added last, so it ends up leftmost in the strip. It only fills in the Source text;
        ' Applied is not raised until Apply or OK.
        Dim browse As Button = AddButton("Browse...", DialogResult.None)
        AddHandler ok.Click, Sub() RaiseEvent Applied(Me, EventArgs.Empty)
        AddHandler cmdApply.Click, Sub() RaiseEvent Applied(Me, EventArgs.Empty)
        AddHandler browse.Click, Sub()
                                     Using d As New OpenFileDialog() With {.Filter = "Images|*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.tif;*.tiff|All Files|*.*"}
                                         If d.ShowDialog() = DialogResult.OK Then txtSource.Text = d.FileName
                                     End Using
                                 End Sub
    End Sub
End Class

''' <summary>
''' Lists every storyboard of a composition with its animations: object, type, delay and duration.
''' </summary>
Public Class frmAnimationView
    Inherits UIDialogBase

    Private lstAnimations As New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .FullRowSelect = True}

    Public Sub New()
        Text = "Animation Report"
        FormBorderStyle = FormBorderStyle.Sizable
        ClientSize = New Size(640, 400)
        Controls.Remove(pContent)
        Controls.Add(lstAnimations)
        lstAnimations.BringToFront()
        For Each c As String In New String() {"Event", "Object", "Animation", "Delay", "Duration"}
            lstAnimations.Columns.Add(c, 120)
        Next
        CancelButton = AddButton("Close", DialogResult.Cancel)
    End Sub

    Public Sub Fill(c As GraphicsComposition)
        ' Clears the list first, so calling Fill again replaces the report rather than adding to
        ' it.
        lstAnimations.Items.Clear()
        For Each s As GraphicsStoryboard In c.GetAllStoryboards()
            For i As Integer = 0 To s.Animations.Count - 1
                ' Only animations that are GraphicsAnimationBuilder get a row; any other kind in
                ' the storyboard is left out of the report.
                Dim b As GraphicsAnimationBuilder = TryCast(s.Animations(i), GraphicsAnimationBuilder)
                If b IsNot Nothing Then
                    ' The Event column joins the storyboard type and its DataName with a space
                    ' when the name is present. For type T with name N it shows "T N"; with no
                    ' name it shows just "T".
                    lstAnimations.Items.Add(New ListViewItem(New String() {s.Type.ToString() & If(String.IsNullOrEmpty(s.DataName), "", " " & s.DataName), b.Object, b.GetType().Name, b.Delay.ToString(), b.Duration.ToString()}))
                End If
            Next
        Next
    End Sub
End Class
