<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFontDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pBottom = New System.Windows.Forms.Panel()
        Me.cmdApply = New UIButton()
        Me.cmdCancel = New UIButton()
        Me.cmdOK = New UIButton()
        Me.txtFont = New System.Windows.Forms.TextBox()
        Me.chkStrikethrough = New System.Windows.Forms.CheckBox()
        Me.chkUnderline = New System.Windows.Forms.CheckBox()
        Me.lstSize = New System.Windows.Forms.ListBox()
        Me.lblFontSize = New System.Windows.Forms.Label()
        Me.txtSize = New System.Windows.Forms.TextBox()
        Me.lstStyle = New System.Windows.Forms.ListBox()
        Me.lblFontStyle = New System.Windows.Forms.Label()
        Me.lstFonts = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.lblFontName = New System.Windows.Forms.Label()
        Me.lstFontWeight = New System.Windows.Forms.ListBox()
        Me.lblFontWeight = New System.Windows.Forms.Label()
        Me.lstLineSpacing = New System.Windows.Forms.ListBox()
        Me.lblLineSpacing = New System.Windows.Forms.Label()
        Me.txtLineSpacing = New System.Windows.Forms.TextBox()
        Me.lstLetterSpacing = New System.Windows.Forms.ListBox()
        Me.lblLetterSpacing = New System.Windows.Forms.Label()
        Me.txtLetterSpacing = New System.Windows.Forms.TextBox()
        Me.pBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'pBottom
        '
        Me.pBottom.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.pBottom.Controls.Add(Me.cmdApply)
        Me.pBottom.Controls.Add(Me.cmdCancel)
        Me.pBottom.Controls.Add(Me.cmdOK)
        Me.pBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pBottom.Location = New System.Drawing.Point(0, 340)
        Me.pBottom.Name = "pBottom"
        Me.pBottom.Size = New System.Drawing.Size(714, 48)
        Me.pBottom.TabIndex = 7
        '
        'cmdApply
        '
        Me.cmdApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdApply.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.cmdApply.ExtraText = Nothing
        Me.cmdApply.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.cmdApply.FlatAppearance.BorderSize = 0
        Me.cmdApply.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(39, Byte), Integer), CType(CType(90, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.cmdApply.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(39, Byte), Integer), CType(CType(90, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.cmdApply.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdApply.ForeColor = System.Drawing.Color.White
        Me.cmdApply.Location = New System.Drawing.Point(7, 7)
        Me.cmdApply.Name = "cmdApply"
        Me.cmdApply.PaletteMode = PaletteMode.Inherit
        Me.cmdApply.Size = New System.Drawing.Size(75, 33)
        Me.cmdApply.TabIndex = 2
        Me.cmdApply.Text = "Apply"
        Me.cmdApply.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.ExtraText = Nothing
        Me.cmdCancel.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.cmdCancel.FlatAppearance.BorderSize = 0
        Me.cmdCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(39, Byte), Integer), CType(CType(90, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.cmdCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(39, Byte), Integer), CType(CType(90, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancel.ForeColor = System.Drawing.Color.White
        Me.cmdCancel.Location = New System.Drawing.Point(601, 7)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.PaletteMode = PaletteMode.Inherit
        Me.cmdCancel.Size = New System.Drawing.Size(106, 33)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.cmdOK.ExtraText = Nothing
        Me.cmdOK.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.cmdOK.FlatAppearance.BorderSize = 0
        Me.cmdOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(39, Byte), Integer), CType(CType(90, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.cmdOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(39, Byte), Integer), CType(CType(90, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOK.ForeColor = System.Drawing.Color.White
        Me.cmdOK.Location = New System.Drawing.Point(520, 7)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.PaletteMode = PaletteMode.Inherit
        Me.cmdOK.Size = New System.Drawing.Size(75, 33)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'txtFont
        '
        Me.txtFont.Location = New System.Drawing.Point(12, 39)
        Me.txtFont.Name = "txtFont"
        Me.txtFont.Size = New System.Drawing.Size(197, 20)
        Me.txtFont.TabIndex = 22
        '
        'chkStrikethrough
        '
        Me.chkStrikethrough.AutoSize = True
        Me.chkStrikethrough.ForeColor = System.Drawing.Color.White
        Me.chkStrikethrough.Location = New System.Drawing.Point(218, 304)
        Me.chkStrikethrough.Name = "chkStrikethrough"
        Me.chkStrikethrough.Size = New System.Drawing.Size(89, 17)
        Me.chkStrikethrough.TabIndex = 21
        Me.chkStrikethrough.Text = "Strikethrough"
        Me.chkStrikethrough.UseVisualStyleBackColor = True
        '
        'chkUnderline
        '
        Me.chkUnderline.AutoSize = True
        Me.chkUnderline.ForeColor = System.Drawing.Color.White
        Me.chkUnderline.Location = New System.Drawing.Point(218, 279)
        Me.chkUnderline.Name = "chkUnderline"
        Me.chkUnderline.Size = New System.Drawing.Size(71, 17)
        Me.chkUnderline.TabIndex = 20
        Me.chkUnderline.Text = "Underline"
        Me.chkUnderline.UseVisualStyleBackColor = True
        '
        'lstSize
        '
        Me.lstSize.FormattingEnabled = True
        Me.lstSize.Location = New System.Drawing.Point(381, 65)
        Me.lstSize.Name = "lstSize"
        Me.lstSize.Size = New System.Drawing.Size(153, 264)
        Me.lstSize.TabIndex = 19
        '
        'lblFontSize
        '
        Me.lblFontSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFontSize.ForeColor = System.Drawing.Color.White
        Me.lblFontSize.Location = New System.Drawing.Point(381, 13)
        Me.lblFontSize.Name = "lblFontSize"
        Me.lblFontSize.Size = New System.Drawing.Size(153, 13)
        Me.lblFontSize.TabIndex = 18
        Me.lblFontSize.Text = "Size:"
        Me.lblFontSize.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtSize
        '
        Me.txtSize.Location = New System.Drawing.Point(381, 39)
        Me.txtSize.Name = "txtSize"
        Me.txtSize.Size = New System.Drawing.Size(153, 20)
        Me.txtSize.TabIndex = 17
        '
        'lstStyle
        '
        Me.lstStyle.FormattingEnabled = True
        Me.lstStyle.Location = New System.Drawing.Point(218, 191)
        Me.lstStyle.Name = "lstStyle"
        Me.lstStyle.Size = New System.Drawing.Size(157, 69)
        Me.lstStyle.TabIndex = 16
        '
        'lblFontStyle
        '
        Me.lblFontStyle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFontStyle.ForeColor = System.Drawing.Color.White
        Me.lblFontStyle.Location = New System.Drawing.Point(215, 161)
        Me.lblFontStyle.Name = "lblFontStyle"
        Me.lblFontStyle.Size = New System.Drawing.Size(160, 13)
        Me.lblFontStyle.TabIndex = 15
        Me.lblFontStyle.Text = "Font Style:"
        Me.lblFontStyle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lstFonts
        '
        Me.lstFonts.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.lstFonts.FullRowSelect = True
        Me.lstFonts.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lstFonts.HideSelection = False
        Me.lstFonts.Location = New System.Drawing.Point(12, 65)
        Me.lstFonts.Name = "lstFonts"
        Me.lstFonts.Size = New System.Drawing.Size(197, 264)
        Me.lstFonts.TabIndex = 14
        Me.lstFonts.UseCompatibleStateImageBehavior = False
        Me.lstFonts.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Width = 170
        '
        'lblFontName
        '
        Me.lblFontName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFontName.ForeColor = System.Drawing.Color.White
        Me.lblFontName.Location = New System.Drawing.Point(12, 13)
        Me.lblFontName.Name = "lblFontName"
        Me.lblFontName.Size = New System.Drawing.Size(197, 13)
        Me.lblFontName.TabIndex = 13
        Me.lblFontName.Text = "Font:"
        Me.lblFontName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lstFontWeight
        '
        Me.lstFontWeight.FormattingEnabled = True
        Me.lstFontWeight.Location = New System.Drawing.Point(218, 39)
        Me.lstFontWeight.Name = "lstFontWeight"
        Me.lstFontWeight.Size = New System.Drawing.Size(157, 108)
        Me.lstFontWeight.TabIndex = 24
        '
        'lblFontWeight
        '
        Me.lblFontWeight.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFontWeight.ForeColor = System.Drawing.Color.White
        Me.lblFontWeight.Location = New System.Drawing.Point(215, 13)
        Me.lblFontWeight.Name = "lblFontWeight"
        Me.lblFontWeight.Size = New System.Drawing.Size(160, 13)
        Me.lblFontWeight.TabIndex = 23
        Me.lblFontWeight.Text = "Font Weight:"
        Me.lblFontWeight.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lstLineSpacing
        '
        Me.lstLineSpacing.FormattingEnabled = True
        Me.lstLineSpacing.Location = New System.Drawing.Point(549, 65)
        Me.lstLineSpacing.Name = "lstLineSpacing"
        Me.lstLineSpacing.Size = New System.Drawing.Size(153, 108)
        Me.lstLineSpacing.TabIndex = 27
        '
        'lblLineSpacing
        '
        Me.lblLineSpacing.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLineSpacing.ForeColor = System.Drawing.Color.White
        Me.lblLineSpacing.Location = New System.Drawing.Point(549, 13)
        Me.lblLineSpacing.Name = "lblLineSpacing"
        Me.lblLineSpacing.Size = New System.Drawing.Size(153, 13)
        Me.lblLineSpacing.TabIndex = 26
        Me.lblLineSpacing.Text = "Line Spacing:"
        Me.lblLineSpacing.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtLineSpacing
        '
        Me.txtLineSpacing.Location = New System.Drawing.Point(549, 39)
        Me.txtLineSpacing.Name = "txtLineSpacing"
        Me.txtLineSpacing.Size = New System.Drawing.Size(153, 20)
        Me.txtLineSpacing.TabIndex = 25
        '
        'lstLetterSpacing
        '
        Me.lstLetterSpacing.FormattingEnabled = True
        Me.lstLetterSpacing.Location = New System.Drawing.Point(549, 234)
        Me.lstLetterSpacing.Name = "lstLetterSpacing"
        Me.lstLetterSpacing.Size = New System.Drawing.Size(153, 95)
        Me.lstLetterSpacing.TabIndex = 30
        '
        'lblLetterSpacing
        '
        Me.lblLetterSpacing.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLetterSpacing.ForeColor = System.Drawing.Color.White
        Me.lblLetterSpacing.Location = New System.Drawing.Point(549, 182)
        Me.lblLetterSpacing.Name = "lblLetterSpacing"
        Me.lblLetterSpacing.Size = New System.Drawing.Size(153, 13)
        Me.lblLetterSpacing.TabIndex = 29
        Me.lblLetterSpacing.Text = "Letter Spacing:"
        Me.lblLetterSpacing.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtLetterSpacing
        '
        Me.txtLetterSpacing.Location = New System.Drawing.Point(549, 208)
        Me.txtLetterSpacing.Name = "txtLetterSpacing"
        Me.txtLetterSpacing.Size = New System.Drawing.Size(153, 20)
        Me.txtLetterSpacing.TabIndex = 28
        '
        'frmFontDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(81, Byte), Integer), CType(CType(155, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(714, 388)
        Me.Controls.Add(Me.lstLetterSpacing)
        Me.Controls.Add(Me.lblLetterSpacing)
        Me.Controls.Add(Me.txtLetterSpacing)
        Me.Controls.Add(Me.lstLineSpacing)
        Me.Controls.Add(Me.lblLineSpacing)
        Me.Controls.Add(Me.txtLineSpacing)
        Me.Controls.Add(Me.lstFontWeight)
        Me.Controls.Add(Me.lblFontWeight)
        Me.Controls.Add(Me.txtFont)
        Me.Controls.Add(Me.chkStrikethrough)
        Me.Controls.Add(Me.chkUnderline)
        Me.Controls.Add(Me.lstSize)
        Me.Controls.Add(Me.lblFontSize)
        Me.Controls.Add(Me.txtSize)
        Me.Controls.Add(Me.lstStyle)
        Me.Controls.Add(Me.lblFontStyle)
        Me.Controls.Add(Me.lstFonts)
        Me.Controls.Add(Me.lblFontName)
        Me.Controls.Add(Me.pBottom)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFontDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Font"
        Me.pBottom.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pBottom As System.Windows.Forms.Panel
    Friend WithEvents cmdApply As UIButton
    Friend WithEvents cmdCancel As UIButton
    Friend WithEvents cmdOK As UIButton
    Friend WithEvents txtFont As System.Windows.Forms.TextBox
    Friend WithEvents chkStrikethrough As System.Windows.Forms.CheckBox
    Friend WithEvents chkUnderline As System.Windows.Forms.CheckBox
    Friend WithEvents lstSize As System.Windows.Forms.ListBox
    Friend WithEvents lblFontSize As System.Windows.Forms.Label
    Friend WithEvents txtSize As System.Windows.Forms.TextBox
    Friend WithEvents lstStyle As System.Windows.Forms.ListBox
    Friend WithEvents lblFontStyle As System.Windows.Forms.Label
    Friend WithEvents lstFonts As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblFontName As System.Windows.Forms.Label
    Friend WithEvents lstFontWeight As System.Windows.Forms.ListBox
    Friend WithEvents lblFontWeight As System.Windows.Forms.Label
    Friend WithEvents lstLineSpacing As System.Windows.Forms.ListBox
    Friend WithEvents lblLineSpacing As System.Windows.Forms.Label
    Friend WithEvents txtLineSpacing As System.Windows.Forms.TextBox
    Friend WithEvents lstLetterSpacing As System.Windows.Forms.ListBox
    Friend WithEvents lblLetterSpacing As System.Windows.Forms.Label
    Friend WithEvents txtLetterSpacing As System.Windows.Forms.TextBox
End Class
