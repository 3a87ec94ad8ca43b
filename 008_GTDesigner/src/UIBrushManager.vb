' Builds and drives a ribbon menu that edits the brush of the currently selected objects, either
' their stroke or their fill depending on whether a stroke-thickness combo was passed to the
' constructor. UpdateBrushUI gathers the objects returned by GetAllObjects into m_Brushes plus
' m_Strokes or m_Fills, then shows the first brush's type or colour and the first stroke's
' thickness, dash and corner style in the controls. Each edit, whether colour, brush type,
' gradient, picture, thickness, dash style or corner style, is applied to every gathered brush or
' stroke inside an undo scope. Gradient and picture editing open modal dialogs held in WithEvents
' fields, so their Applied events can read the dialog controls back.
Imports GraphicsEngine
Imports D2DEngine

Public Class UIBrushManager
    Inherits UIManagerBase

    ''' <summary>
    ''' Assigned only at the end of the constructor, after its items have been built; UpdateBrushUI
    ''' sets its Text and SmallImage to show the current brush type.
    ''' </summary>
    Private WithEvents m_Menu As C1.Win.C1Ribbon.RibbonMenu

    Private WithEvents m_Transparent As C1.Win.C1Ribbon.RibbonButton
    Private WithEvents m_Gradient As C1.Win.C1Ribbon.RibbonButton
    Private WithEvents m_Bitmap As C1.Win.C1Ribbon.RibbonButton

    ''' <summary>
    ''' Non-null only in stroke mode, and IsStroke tests exactly that, so this field decides which
    ''' object type UpdateBrushUI gathers.
    ''' </summary>
    Private WithEvents m_StrokeThickness As RibbonComboWrapper
    Private WithEvents m_StrokeStyle As C1.Win.C1Ribbon.RibbonComboBox

    Private WithEvents m_GradientForm As frmGradient
    Private WithEvents m_CornerStyle As C1.Win.C1Ribbon.RibbonComboBox

    ''' <summary>
    ''' Brushes of the gathered objects, refilled by every UpdateBrushUI call; entry 0 alone drives
    ''' what the menu displays, while edits apply to all entries.
    ''' </summary>
    Private m_Brushes As New List(Of GraphicsBrush)

    Private m_Strokes As New List(Of StrokeObjectBase)
    Private m_Fills As New List(Of BrushObjectBase)

    Private WithEvents m_BitmapForm As frmBitmap

    Private WithEvents m_ShowBrush As System.Windows.Forms.ToolStripItem

    ''' <summary>
    ''' Both accessible objects are looked up on first use and cached, so the accessibility tree is
    ''' searched at most once per successful lookup.
    ''' </summary>
    Private m_BrushAccess As AccessibleObject
    Private m_HomeAccess As AccessibleObject

    Protected ReadOnly Property IsStroke As Boolean
        Get
            If m_StrokeThickness IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Opens the menu from the context menu by invoking the default action of the object named
    ''' "rHome" first and then the one named after the menu; either step is skipped if its lookup
    ''' returned Nothing.
    ''' </summary>
    Private Sub m_ShowBrush_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ShowBrush.Click
        If m_HomeAccess Is Nothing Then
            m_HomeAccess = UIHelper.FindAccessibleObject(m_Menu.Ribbon.AccessibilityObject, "rHome")
        End If
        If m_HomeAccess IsNot Nothing Then m_HomeAccess.DoDefaultAction()

        If m_BrushAccess Is Nothing Then
            m_BrushAccess = UIHelper.FindAccessibleObject(m_Menu.Ribbon.AccessibilityObject, m_Menu.Name)
        End If
        If m_BrushAccess IsNot Nothing Then m_BrushAccess.DoDefaultAction()
    End Sub

    ''' <summary>
    ''' Refreshes this manager's brush state before letting the base class update.
    ''' </summary>
    Protected Overrides Sub UpdateUI()
        UpdateBrushUI()
        MyBase.UpdateUI()
    End Sub

    ''' <summary>
    ''' A null m_StrokeStyle means fill mode, and only then is a separator added before the entry;
    ''' the returned item is kept in m_ShowBrush so its Click reaches m_ShowBrush_Click.
    ''' </summary>
    Public Overrides Sub SetupContextMenu(ByVal ctx As ContextMenuStrip)
        If m_StrokeStyle Is Nothing Then
            ctx.Items.Add("-")
            m_ShowBrush = ctx.Items.Add("Edit Fill")
        Else
            m_ShowBrush = ctx.Items.Add("Edit Stroke")
        End If
    End Sub

    ''' <summary>
    ''' Clears the menu and rebuilds it; the stroke-only controls are filled only when a thickness
    ''' combo is supplied.
    ''' </summary>
    Public Sub New(ByVal mnu As C1.Win.C1Ribbon.RibbonMenu, _
                   ByVal strokeStyle As C1.Win.C1Ribbon.RibbonComboBox, _
                   ByVal strokeThickness As C1.Win.C1Ribbon.RibbonComboBox, _
                   ByVal groups As C1.Win.C1Ribbon.RibbonGroup(), _
                   ByVal cornerStyle As C1.Win.C1Ribbon.RibbonComboBox)

        Dim i As Integer

        m_Groups = groups

        With mnu
            .Items.Clear()

            If strokeThickness IsNot Nothing Then
                m_StrokeThickness = New RibbonComboWrapper(strokeThickness)
                ' Thickness choices are 0 to 15 in steps of 1, then 16 to 48 in steps of 2, giving
                ' 16 + 17 = 33 entries.
                For i = 0 To 15
                    m_StrokeThickness.ComboBox.Items.Add(i.ToString)
                Next
                For i = 16 To 48 Step 2
                    m_StrokeThickness.ComboBox.Items.Add(i.ToString)
                Next

                m_StrokeStyle = strokeStyle
                ' These button texts must match the strings compared in UpdateBrushUI and
                ' m_StrokeStyle_TextChanged, because dash styles are mapped to and from the combo
                ' by text.
                Dim f As New C1.Win.C1Ribbon.RibbonButton
                f.Text = "Solid"
                f.SmallImage = My.Resources.solid16
                m_StrokeStyle.Items.Add(f)
                f = New C1.Win.C1Ribbon.RibbonButton
                f.Text = "Dash"
                f.SmallImage = My.Resources.dash16
                m_StrokeStyle.Items.Add(f)
                f = New C1.Win.C1Ribbon.RibbonButton
                f.Text = "Dot"
                f.SmallImage = My.Resources.dot16
                m_StrokeStyle.Items.Add(f)
                f = New C1.Win.C1Ribbon.RibbonButton
                f.Text = "Dash Dot"
                f.SmallImage = My.Resources.dashdot16
                m_StrokeStyle.Items.Add(f)
                f = New C1.Win.C1Ribbon.RibbonButton
                f.Text = "Dash Dot Dot"
                f.SmallImage = My.Resources.dashdotdot16
                m_StrokeStyle.Items.Add(f)

                m_CornerStyle = cornerStyle
                ' These texts are likewise matched by text in UpdateBrushUI and
                ' m_CornerStyle_TextChanged.
                m_CornerStyle.Items.Add("Rounded")
                m_CornerStyle.Items.Add("Square")
            End If

            ' The colour picker goes first, so the separator and the Transparent, Gradient and
            ' Picture buttons follow it in the menu.
            CreateColorPicker(.Items)

            Dim s As New C1.Win.C1Ribbon.RibbonSeparator
            .Items.Add(s)

            m_Transparent = New C1.Win.C1Ribbon.RibbonButton
            m_Transparent.Text = "Transparent"
            m_Transparent.SmallImage = My.Resources.transparent16
            .Items.Add(m_Transparent)

            m_Gradient = New C1.Win.C1Ribbon.RibbonButton
            m_Gradient.Text = "Gradient"
            m_Gradient.SmallImage = My.Resources.gradient16
            .Items.Add(m_Gradient)


            m_Bitmap = New C1.Win.C1Ribbon.RibbonButton
            m_Bitmap.Text = "Picture"
            m_Bitmap.SmallImage = My.Resources.image16
            .Items.Add(m_Bitmap)

        End With

        m_Menu = mnu

        ' Syncs the new controls with the current selection straight away.
        UpdateBrushUI()
    End Sub

    ''' <summary>
    ''' Sets the colour on every gathered brush and forces its type to Color; the undo monitor
    ''' exists only when undo is requested and is disposed at the end to close the scope. The UI is
    ''' rebuilt only if some type changed, for example when one of two selected brushes was a
    ''' gradient.
    ''' </summary>
    Protected Overrides Sub SetColor(ByVal c As ColorF, ByVal undo As Boolean)
        If m_Brushes.Count > 0 Then
            Dim u As GraphicsEditorUndoMonitorMulti = Nothing
            If undo Then
                u = CreateUndoMulti("Brush Color")
            End If

            Dim fUpdate As Boolean = False

            For Each b In m_Brushes
                b.Color = c
                If b.Type <> GraphicsBrushType.Color Then
                    b.Type = GraphicsBrushType.Color
                    fUpdate = True
                End If
            Next

            If fUpdate Then UpdateBrushUI()

            If u IsNot Nothing Then u.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Runs between BeginUpdate and EndUpdate; the change handlers below return early while
    ''' Updating is set, so filling the controls here does not write values back to the objects.
    ''' </summary>
    Private Sub UpdateBrushUI()
        BeginUpdate()

        m_Fills.Clear()
        m_Brushes.Clear()
        m_Strokes.Clear()

        Dim obj = GetAllObjects()

        ' Groups start disabled and are re-enabled as soon as one matching object is found, so an
        ' empty or unmatched selection leaves them off.
        SetGroups(False)

        'Iterate through objects
        If obj IsNot Nothing Then
            For Each o In obj
                ' Stroke mode gathers only StrokeObjectBase objects and their stroke brushes; fill
                ' mode gathers only BrushObjectBase objects and their fills, so m_Strokes stays
                ' empty in fill mode.
                If IsStroke Then
                    If TypeOf o Is StrokeObjectBase Then
                        Dim s = DirectCast(o, StrokeObjectBase)
                        m_Strokes.Add(s)
                        m_Brushes.Add(s.StrokeBrush)
                        SetGroups(True)
                    End If
                Else
                    If TypeOf o Is BrushObjectBase Then
                        Dim s = DirectCast(o, BrushObjectBase)
                        m_Brushes.Add(s.Fill)
                        m_Fills.Add(s)
                        SetGroups(True)
                    End If
                End If
            Next
        End If

        If m_Brushes.Count > 0 Then
            Dim b = m_Brushes(0)

            If b IsNot Nothing Then
                ' The alpha control stays disabled for every brush type except Color, which
                ' re-enables it below.
                m_ColorPickerAlphaHost.Enabled = False

                Select Case b.Type
                    ' Tiled and unscaled bitmap brushes leave the menu text and image as they
                    ' were.
                    Case GraphicsBrushType.Bitmap_Tiled, GraphicsBrushType.Bitmap_Unscaled
                    Case GraphicsBrushType.Transparent
                        m_Menu.Text = "Transparent"
                        m_Menu.SmallImage = My.Resources.transparent16
                    Case GraphicsBrushType.Color
                        m_Menu.Text = "Color"
                        m_Menu.SmallImage = My.Resources.color16b
                        Dim col As ColorF = b.Color
                        SetColorUI(col)
                        m_ColorPickerAlphaHost.Enabled = True
                    Case GraphicsBrushType.Gradient_Linear, GraphicsBrushType.Gradient_Radial
                        m_Menu.Text = "Gradient"
                        m_Menu.SmallImage = My.Resources.gradient16
                    Case GraphicsBrushType.Bitmap
                        m_Menu.Text = "Picture"
                        m_Menu.SmallImage = My.Resources.image16
                End Select

            End If
        End If

        ' m_Strokes can only be non-empty in stroke mode, so m_StrokeThickness is set whenever
        ' this block runs.
        If m_Strokes.Count > 0 Then
            Dim s = m_Strokes(0)

            ' The thickness is written as text, so a value like 2.5 shows as "2.5" even though it
            ' is not one of the listed entries.
            m_StrokeThickness.Value = s.StrokeThickness.ToString

            Select Case s.StrokeStyle.DashStyle
                Case GraphicsDashStyle.Solid : m_StrokeStyle.Text = "Solid"
                Case GraphicsDashStyle.Dash : m_StrokeStyle.Text = "Dash"
                Case GraphicsDashStyle.DashDot : m_StrokeStyle.Text = "Dash Dot"
                Case GraphicsDashStyle.Dot : m_StrokeStyle.Text = "Dot"
                Case GraphicsDashStyle.DashDotDot : m_StrokeStyle.Text = "Dash Dot Dot"
            End Select

            ' The corner combo is shown only when the first stroke is a RectangleObject and hidden
            ' otherwise.
            If TypeOf s Is RectangleObject Then
                Select Case DirectCast(s, RectangleObject).CornerStyle
                    Case GraphicsCornerStyle.Rounded
                        m_CornerStyle.Text = "Rounded"
                    Case GraphicsCornerStyle.Square
                        m_CornerStyle.Text = "Square"
                End Select
                m_CornerStyle.Visible = True
            Else
                m_CornerStyle.Visible = False
            End If
        End If

        EndUpdate()
    End Sub

    ''' <summary>
    ''' Changes the type on every gathered brush within one undo scope, and rebuilds the UI only if
    ''' at least one brush actually changed.
    ''' </summary>
    Private Sub SetType(ByVal t As GraphicsBrushType)
        If m_Brushes.Count > 0 Then
            Using m_UndoMonitor = CreateUndoMulti("Brush Type")
                Dim fUpdate As Boolean = False

                For Each b In m_Brushes
                    If b.Type <> t Then
                        b.Type = t
                        fUpdate = True
                    End If
                Next

                If fUpdate Then UpdateBrushUI()
            End Using
        End If
    End Sub

    Private Sub m_Transparent_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Transparent.Click
        SetType(GraphicsBrushType.Transparent)
    End Sub

    ''' <summary>
    ''' The dialog is seeded from the first brush; any non-gradient type starts as a linear
    ''' gradient.
    ''' </summary>
    Private Sub m_Gradient_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Gradient.Click
        If m_Brushes.Count = 0 Then Exit Sub

        Dim br = m_Brushes(0)
        Dim t = br.Type

        If t <> GraphicsBrushType.Gradient_Linear And t <> GraphicsBrushType.Gradient_Radial Then
            t = GraphicsBrushType.Gradient_Linear
        End If

        Using g As New frmGradient
            m_GradientForm = g

            UIHelper.FillComboFromEnum(g.cboGradientType, CType(t, GraphicsGradientType), t)
            UIHelper.FillComboFromEnum(g.cboWrap, br.WrapX, br.WrapX)

            ' Default stops are created when the brush has none, so the dialog always has stops to
            ' show.
            If br.Stops.Count = 0 Then br.CreateDefaultStops()

            g.tAngle.Value = br.GradientAngle

            Dim items = g.gStops.Items
            With br.Stops
                For i = 0 To .Count - 1
                    Dim item As UIGradientItem = Nothing
                    Dim l As GraphicsGradientStop = .Item(i)

                    ' Stops at positions 0 and 1 recolour the dialog's existing first and last
                    ' items instead of adding new ones; for stops at 0, 0.5 and 1, the two ends
                    ' are recoloured and one item is added at 0.5.
                    If l.Position = 0 Then
                        item = items(0)
                        item.Color = GDIHelper.ToColor(l.Color)
                    ElseIf l.Position = 1 Then
                        item = items(items.Length - 1)
                        item.Color = GDIHelper.ToColor(l.Color)
                    Else
                        item = New UIGradientItem(l.Position, GDIHelper.ToColor(l.Color))
                        g.gStops.Add(item)
                    End If
                Next
            End With

            ' Applied can fire while the modal dialog is open and reads m_GradientForm, so the
            ' field is set before ShowDialog and cleared only after it returns.
            g.ShowDialog()
            m_GradientForm = Nothing
        End Using
    End Sub

    ''' <summary>
    ''' Replaces each brush's stops with the dialog's items, then sets wrap, angle and gradient
    ''' type, and always rebuilds the UI afterward.
    ''' </summary>
    Private Sub m_GradientForm_Applied(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_GradientForm.Applied
        If m_Brushes.Count = 0 Then Exit Sub

        Using m_UndoMonitor = CreateUndoXMLMulti("Gradient")
            Dim g = m_GradientForm

            Dim t As GraphicsGradientType = UIHelper.GetEnumFromCombo(g.cboGradientType, t)

            For Each b In m_Brushes
                b.Stops.Clear()
                For Each item In g.gStops.Items
                    Dim l As New GraphicsGradientStop
                    l.Position = item.Position
                    l.Color = GDIHelper.FromColor(item.Color)
                    b.Stops.Add(l)
                Next
                ' The brush's current WrapX is the fallback for both axes, and both take the same
                ' single wrap combo value.
                Dim ws As GraphicsWrap = b.WrapX
                b.WrapX = UIHelper.GetEnumFromCombo(g.cboWrap, ws)
                b.WrapY = UIHelper.GetEnumFromCombo(g.cboWrap, ws)
                b.GradientAngle = g.tAngle.Value

                b.Type = t
            Next

            UpdateBrushUI()

        End Using

    End Sub

    ''' <summary>
    ''' The picture dialog shows only the first brush's settings, but Applied writes them to every
    ''' gathered brush.
    ''' </summary>
    Private Sub m_Bitmap_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Bitmap.Click
        If m_Brushes.Count = 0 Then Exit Sub

        Dim b = m_Brushes(0)
        If b Is Nothing Then Exit Sub

        Using f As New frmBitmap
            m_BitmapForm = f

            f.txtSource.Text = UIGraphicsHelper.GetBitmapSource(b.Bitmap)
            UIHelper.FillComboFromEnum(f.cboSizeMode, b.BitmapSizeMode, b.BitmapSizeMode)
            UIHelper.FillComboFromEnum(f.cboWrapX, b.WrapX, b.WrapX)
            UIHelper.FillComboFromEnum(f.cboWrapY, b.WrapY, b.WrapY)
            f.txtScaleX.Text = CStr(b.BitmapScale.X)
            f.txtScaleY.Text = CStr(b.BitmapScale.Y)

            f.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Records one undo entry, then copies the source, size mode, wrap and scale to each brush
    ''' before switching all of them to the Bitmap type.
    ''' </summary>
    Private Sub m_BitmapForm_Applied(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_BitmapForm.Applied
        If m_Brushes.Count = 0 Then Exit Sub

        AddUndoMulti("Picture Change")

        Dim f = DirectCast(sender, frmBitmap)

        For Each b In m_Brushes
            UIGraphicsHelper.SetBitmapSource(b.Composition, b.Bitmap, f.txtSource.Text)
            b.BitmapSizeMode = UIHelper.GetEnumFromCombo(f.cboSizeMode, b.BitmapSizeMode)
            b.WrapX = UIHelper.GetEnumFromCombo(f.cboWrapX, b.WrapX)
            b.WrapY = UIHelper.GetEnumFromCombo(f.cboWrapY, b.WrapY)
            Dim sc = b.BitmapScale
            ' The scale is replaced only when both texts parse; for "2" and "abc" the brush keeps
            ' its old scale.
            If GraphicsXML.SingleTryParse(f.txtScaleX.Text, sc.X) AndAlso _
                GraphicsXML.SingleTryParse(f.txtScaleY.Text, sc.Y) Then
                b.BitmapScale = sc
            End If
        Next

        ' SetType opens its own undo scope and rebuilds the UI only if some brush was not already
        ' of type Bitmap.
        SetType(GraphicsBrushType.Bitmap)
    End Sub

    ''' <summary>
    ''' Ignored while the UI is being filled or when nothing is gathered; text that does not parse
    ''' as a Single is ignored, otherwise every non-null stroke gets the value.
    ''' </summary>
    Private Sub m_StrokeThickness_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_StrokeThickness.ValueChanged
        If m_Strokes.Count = 0 Then Exit Sub
        If Updating Then Exit Sub

        Dim f As Single = 0
        If Single.TryParse(m_StrokeThickness.Value, f) Then
            Using m_UndoMonitor = CreateUndoMulti("Stroke Thickness")
                For Each s In m_Strokes
                    If s IsNot Nothing Then
                        s.StrokeThickness = f
                    End If
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Maps the committed combo text back to a dash style; text that matches none of the five names
    ''' changes nothing.
    ''' </summary>
    Private Sub m_StrokeStyle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_StrokeStyle.ChangeCommitted
        If Updating Then Exit Sub
        If m_Strokes.Count = 0 Then Exit Sub

        Using m_UndoMonitor = CreateUndoMulti("Stroke Style")
            Select Case m_StrokeStyle.Text
                Case "Solid" : SetStrokeDashStyle(GraphicsDashStyle.Solid)
                Case "Dash" : SetStrokeDashStyle(GraphicsDashStyle.Dash)
                Case "Dot" : SetStrokeDashStyle(GraphicsDashStyle.Dot)
                Case "Dash Dot" : SetStrokeDashStyle(GraphicsDashStyle.DashDot)
                Case "Dash Dot Dot" : SetStrokeDashStyle(GraphicsDashStyle.DashDotDot)
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' With no gathered strokes SetStrokeCornerStyle loops over nothing, and among strokes only
    ''' RectangleObject instances are changed.
    ''' </summary>
    Private Sub m_CornerStyle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_CornerStyle.ChangeCommitted
        If Updating Then Exit Sub

        Using m_UndoMonitor = CreateUndoMulti("Corner Style")
            Select Case m_CornerStyle.Text
                Case "Rounded" : SetStrokeCornerStyle(GraphicsCornerStyle.Rounded)
                Case "Square" : SetStrokeCornerStyle(GraphicsCornerStyle.Square)
            End Select
        End Using
    End Sub

    Private Sub SetStrokeDashStyle(ByVal s As GraphicsDashStyle)
        For Each stk In m_Strokes
            If stk IsNot Nothing Then
                stk.StrokeStyle.DashStyle = s
            End If
        Next
    End Sub

    Private Sub SetStrokeCornerStyle(ByVal s As GraphicsCornerStyle)
        For Each stk In m_Strokes
            If stk IsNot Nothing Then
                If TypeOf stk Is RectangleObject Then
                    DirectCast(stk, RectangleObject).CornerStyle = s
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Refreshes the recent-colour list each time the menu opens.
    ''' </summary>
    Private Sub m_Menu_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Menu.DropDown
        UpdateRecentColors()
    End Sub
End Class
