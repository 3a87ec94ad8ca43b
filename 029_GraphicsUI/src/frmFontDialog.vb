' Shows a dialog that edits an IGraphicsFont in place. EditFont must be assigned before the form
' loads, because Load reads every property of it to fill the pickers and text boxes. Picking an
' item in any list copies its text into the matching text box, and Apply reads only those text
' boxes and the style and weight lists. Apply writes straight onto the held font object, so
' changes made with the Apply button remain on that font even if the dialog is later cancelled.
Imports GraphicsEngine

Public Class frmFontDialog
    Private m_Font As IGraphicsFont
    Private m_Fonts As GraphicsFontBase()

    Public Property EditFont As IGraphicsFont
        Get
            Return m_Font
        End Get
        Set(ByVal value As IGraphicsFont)
            m_Font = value
        End Set
    End Property

    Private Sub frmTitleFont_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ThemeManager.SetupForm(Me)

        FillFonts()
        FillSizes()
        FillLineSpacing()
        FillLetterSpacing()
        ' Preselects the font's current style and weight while the enum names are being listed.
        FillStyle(m_Font.Style)
        FillWeight(m_Font.Weight)
        txtFont.Text = GraphicsFontBase.GetDisplayName(m_Font.Name, m_Font.Stretch)
        txtSize.Text = m_Font.Size.ToString()

        Dim LineSpacing As Single = m_Font.LineSpacing
        ' A stored spacing of 0 is shown as 1, and Apply turns 1 back into 0, so the two mean the
        ' same setting.
        If LineSpacing = 0 Then
            LineSpacing = 1
        End If

        txtLineSpacing.Text = Math.Round(LineSpacing, 2)
        chkUnderline.Checked = m_Font.Decorations(GraphicsTextDecorationLocation.UnderLine)
        chkStrikethrough.Checked = m_Font.Decorations(GraphicsTextDecorationLocation.LineThrough)

        Dim LetterSpacing As Single = m_Font.LetterSpacing
        txtLetterSpacing.Text = Math.Round(LetterSpacing, 2)
    End Sub

    ''' <summary>
    ''' Needs Load to have run first, since the font lookup searches m_Fonts, which FillFonts fills.
    ''' </summary>
    Public Sub Apply()
        'Font Name
        Dim SelectedFont As GraphicsFontBase = GraphicsFontBase.GetFontByDisplayName(txtFont.Text, m_Fonts)
        m_Font.Name = SelectedFont.FamilyName
        m_Font.Stretch = SelectedFont.Stretch

        'Font Size
        Dim Size As Single = 0
        ' Text that is not a number leaves the size unchanged.
        If Single.TryParse(txtSize.Text, Size) Then
            m_Font.Size = Size
        End If

        'Underline / Strikethrough
        m_Font.Decorations(GraphicsTextDecorationLocation.UnderLine) = chkUnderline.Checked
        m_Font.Decorations(GraphicsTextDecorationLocation.LineThrough) = chkStrikethrough.Checked

        'Font style
        Dim Selected As String = lstStyle.SelectedItem
        ' Matches the selected list text back to an enum value by name; with nothing selected no
        ' name matches and the style stays as it was.
        For Each Style As GraphicsFontStyle In [Enum].GetValues(GetType(GraphicsFontStyle))
            If Selected = Style.ToString() Then
                m_Font.Style = Style
            End If
        Next

        'Font weight
        Selected = lstFontWeight.SelectedItem
        For Each Weight As GraphicsFontWeight In [Enum].GetValues(GetType(GraphicsFontWeight))
            If Selected = Weight.ToString() Then
                m_Font.Weight = Weight
            End If
        Next

        'Line spacing
        Dim LineSpacing As Single = 0
        ' The result is not checked: text that is not a number parses to 0, which is the same
        ' value that "1" becomes below.
        Single.TryParse(txtLineSpacing.Text, LineSpacing)
        If LineSpacing = 1 Then
            LineSpacing = 0
        End If
        m_Font.LineSpacing = LineSpacing

        'Letter spacing
        Dim LetterSpacing As Single = 0
        ' Unlike line spacing, letter spacing keeps its old value when the text is not a number.
        If Single.TryParse(txtLetterSpacing.Text, LetterSpacing) Then
            m_Font.LetterSpacing = LetterSpacing
        End If
    End Sub

    Private Sub FillFonts()
        Me.lstFonts.BeginUpdate()
        lstFonts.Items.Clear()
        ' Keeps the list that Apply later searches by display name.
        m_Fonts = m_Font.GetDisplayFonts()
        For Each Font As GraphicsFontBase In m_Fonts
            Dim Item As ListViewItem = lstFonts.Items.Add(Font.DisplayName)
            ' Draws each entry in its own family at 14 points; if that font cannot be created, the
            ' error is ignored and the entry keeps the list's default font.
            Try
                Dim F As New Drawing.Font(Font.FamilyName, 14)
                Item.Font = F
            Catch ex As Exception
            End Try
        Next
        Me.lstFonts.EndUpdate()
    End Sub

    Private Sub FillSizes()
        lstSize.Items.Clear()
        ' Produces 8 to 12, then 14, 16 up to 28, then the fixed larger sizes.
        For i As Integer = 8 To 12
            lstSize.Items.Add(i.ToString())
        Next
        For i As Integer = 14 To 28 Step 2
            lstSize.Items.Add(i.ToString())
        Next
        lstSize.Items.Add("36")
        lstSize.Items.Add("48")
        lstSize.Items.Add("72")
        lstSize.Items.Add("84")
        lstSize.Items.Add("96")
        lstSize.Items.Add("108")
        lstSize.Items.Add("144")
    End Sub

    Private Sub FillLineSpacing()
        lstLineSpacing.Items.Clear()
        For i As Integer = 1 To 20
            ' i / 10 gives 0.1 up to 2.0; rounding to one decimal removes Single noise from the
            ' text, so 3 shows as "0.3".
            Dim Value As Single = i / 10
            lstLineSpacing.Items.Add(Math.Round(Value, 1).ToString())
        Next
    End Sub

    Private Sub FillLetterSpacing()
        lstLetterSpacing.Items.Clear()
        For i As Integer = 0 To 20
            ' Gives -5.0 to 5.0 in half steps: i = 0 gives -5, i = 10 gives 0, i = 20 gives 5.
            Dim Value As Single = (i - 10) / 2
            lstLetterSpacing.Items.Add(Math.Round(Value, 1).ToString())
        Next
    End Sub

    Private Sub FillStyle(ByVal selected As GraphicsFontStyle)
        Me.lstStyle.Items.Clear()
        For Each Style As GraphicsFontStyle In [Enum].GetValues(GetType(GraphicsFontStyle))
            lstStyle.Items.Add(Style.ToString())
            If Style = selected Then
                ' The matching item was just added, so its index is the last one.
                lstStyle.SelectedIndex = lstStyle.Items.Count - 1
            End If
        Next
    End Sub

    Private Sub FillWeight(ByVal selected As GraphicsFontWeight)
        Me.lstFontWeight.Items.Clear()
        For Each Weight As GraphicsFontWeight In [Enum].GetValues(GetType(GraphicsFontWeight))
            lstFontWeight.Items.Add(Weight.ToString())
            If Weight = selected Then
                lstFontWeight.SelectedIndex = lstFontWeight.Items.Count - 1
            End If
        Next
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' Applies the edits before closing so the caller sees them when it gets OK.
        Apply()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Closes without calling Apply, but edits saved earlier with the Apply button stay on the
        ' font.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdApply.Click
        Apply()
    End Sub

    Private Sub lstSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstSize.SelectedIndexChanged
        Dim Selected As String = lstSize.SelectedItem
        If Selected IsNot Nothing Then
            txtSize.Text = Selected
        End If
    End Sub

    Private Sub lstFonts_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstFonts.SelectedIndexChanged
        ' Clicking a selected item again can leave nothing selected, so the count is checked
        ' before taking the first item.
        If lstFonts.SelectedItems.Count > 0 Then
            Dim Selected As ListViewItem = lstFonts.SelectedItems(0)
            txtFont.Text = Selected.Text
        End If
    End Sub

    Private Sub lstLineSpacing_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstLineSpacing.SelectedIndexChanged
        Dim Selected As String = lstLineSpacing.SelectedItem
        If Selected IsNot Nothing Then
            txtLineSpacing.Text = Selected
        End If
    End Sub

    Private Sub lstLetterSpacing_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstLetterSpacing.SelectedIndexChanged
        Dim Selected As String = lstLetterSpacing.SelectedItem
        If Selected IsNot Nothing Then
            txtLetterSpacing.Text = Selected
        End If
    End Sub
End Class
