<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UIColorDialog
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UIColorDialog))
        Me.pctColor = New System.Windows.Forms.PictureBox()
        Me.txtHTML = New System.Windows.Forms.TextBox()
        Me.lblHash = New System.Windows.Forms.Label()
        Me.cmdColorPicker = New GraphicsUI.UIButton()
        Me.pRecent = New GraphicsUI.UIColorPalette()
        Me.pPalette = New GraphicsUI.UIColorPalette()
        Me.cColorBox = New GraphicsUI.UIColorBox()
        Me.sliderA = New GraphicsUI.UIColorSlider()
        Me.sliderV = New GraphicsUI.UIColorSlider()
        Me.sliderS = New GraphicsUI.UIColorSlider()
        Me.sliderH = New GraphicsUI.UIColorSlider()
        Me.sliderB = New GraphicsUI.UIColorSlider()
        Me.sliderG = New GraphicsUI.UIColorSlider()
        Me.sliderR = New GraphicsUI.UIColorSlider()
        CType(Me.pctColor, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pctColor
        '
        Me.pctColor.Location = New System.Drawing.Point(389, 15)
        Me.pctColor.Name = "pctColor"
        Me.pctColor.Size = New System.Drawing.Size(32, 32)
        Me.pctColor.TabIndex = 9
        Me.pctColor.TabStop = False
        '
        'txtHTML
        '
        Me.txtHTML.Location = New System.Drawing.Point(445, 21)
        Me.txtHTML.Name = "txtHTML"
        Me.txtHTML.Size = New System.Drawing.Size(112, 20)
        Me.txtHTML.TabIndex = 12
        '
        'lblHash
        '
        Me.lblHash.AutoSize = True
        Me.lblHash.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHash.ForeColor = System.Drawing.Color.White
        Me.lblHash.Location = New System.Drawing.Point(425, 24)
        Me.lblHash.Name = "lblHash"
        Me.lblHash.Size = New System.Drawing.Size(15, 13)
        Me.lblHash.TabIndex = 13
        Me.lblHash.Text = "#"
        '
        'cmdColorPicker
        '
        Me.cmdColorPicker.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cmdColorPicker.ExtraText = Nothing
        Me.cmdColorPicker.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.cmdColorPicker.FlatAppearance.BorderSize = 0
        Me.cmdColorPicker.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(96, Byte), Integer))
        Me.cmdColorPicker.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(96, Byte), Integer))
        Me.cmdColorPicker.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdColorPicker.ForeColor = System.Drawing.Color.White
        Me.cmdColorPicker.Image = CType(resources.GetObject("cmdColorPicker.Image"), System.Drawing.Image)
        Me.cmdColorPicker.Location = New System.Drawing.Point(516, 335)
        Me.cmdColorPicker.Name = "cmdColorPicker"
        Me.cmdColorPicker.PaletteMode = GraphicsUI.UIButtonPaletteMode.None
        Me.cmdColorPicker.Size = New System.Drawing.Size(40, 40)
        Me.cmdColorPicker.TabIndex = 14
        Me.cmdColorPicker.UseVisualStyleBackColor = False
        '
        'pRecent
        '
        Me.pRecent.Location = New System.Drawing.Point(259, 276)
        Me.pRecent.Name = "pRecent"
        Me.pRecent.SelectedColor = System.Drawing.Color.Empty
        Me.pRecent.Size = New System.Drawing.Size(115, 96)
        Me.pRecent.TabIndex = 11
        Me.pRecent.Text = "UiColorPalette1"
        '
        'pPalette
        '
        Me.pPalette.Location = New System.Drawing.Point(14, 276)
        Me.pPalette.Name = "pPalette"
        Me.pPalette.SelectedColor = System.Drawing.Color.Empty
        Me.pPalette.Size = New System.Drawing.Size(234, 96)
        Me.pPalette.TabIndex = 10
        Me.pPalette.Text = "UiColorPalette1"
        '
        'cColorBox
        '
        Me.cColorBox.Color = System.Drawing.Color.Empty
        Me.cColorBox.Location = New System.Drawing.Point(14, 15)
        Me.cColorBox.Name = "cColorBox"
        Me.cColorBox.Size = New System.Drawing.Size(360, 255)
        Me.cColorBox.TabIndex = 8
        Me.cColorBox.Text = "UiColorBox1"
        '
        'sliderA
        '
        Me.sliderA.BackColor = System.Drawing.Color.Black
        Me.sliderA.Label = "A"
        Me.sliderA.Location = New System.Drawing.Point(385, 246)
        Me.sliderA.Maximum = 255
        Me.sliderA.Name = "sliderA"
        Me.sliderA.Size = New System.Drawing.Size(180, 30)
        Me.sliderA.TabIndex = 7
        Me.sliderA.Value = 0
        '
        'sliderV
        '
        Me.sliderV.BackColor = System.Drawing.Color.Black
        Me.sliderV.Label = "V"
        Me.sliderV.Location = New System.Drawing.Point(385, 199)
        Me.sliderV.Maximum = 100
        Me.sliderV.Name = "sliderV"
        Me.sliderV.Size = New System.Drawing.Size(180, 30)
        Me.sliderV.TabIndex = 6
        Me.sliderV.Value = 0
        '
        'sliderS
        '
        Me.sliderS.BackColor = System.Drawing.Color.Black
        Me.sliderS.Label = "S"
        Me.sliderS.Location = New System.Drawing.Point(385, 173)
        Me.sliderS.Maximum = 100
        Me.sliderS.Name = "sliderS"
        Me.sliderS.Size = New System.Drawing.Size(180, 30)
        Me.sliderS.TabIndex = 5
        Me.sliderS.Value = 0
        '
        'sliderH
        '
        Me.sliderH.BackColor = System.Drawing.Color.Black
        Me.sliderH.Label = "H"
        Me.sliderH.Location = New System.Drawing.Point(385, 146)
        Me.sliderH.Maximum = 360
        Me.sliderH.Name = "sliderH"
        Me.sliderH.Size = New System.Drawing.Size(180, 30)
        Me.sliderH.TabIndex = 4
        Me.sliderH.Value = 0
        '
        'sliderB
        '
        Me.sliderB.BackColor = System.Drawing.Color.Black
        Me.sliderB.Label = "B"
        Me.sliderB.Location = New System.Drawing.Point(385, 100)
        Me.sliderB.Maximum = 255
        Me.sliderB.Name = "sliderB"
        Me.sliderB.Size = New System.Drawing.Size(180, 30)
        Me.sliderB.TabIndex = 3
        Me.sliderB.Value = 0
        '
        'sliderG
        '
        Me.sliderG.BackColor = System.Drawing.Color.Black
        Me.sliderG.Label = "G"
        Me.sliderG.Location = New System.Drawing.Point(385, 74)
        Me.sliderG.Maximum = 255
        Me.sliderG.Name = "sliderG"
        Me.sliderG.Size = New System.Drawing.Size(180, 30)
        Me.sliderG.TabIndex = 2
        Me.sliderG.Value = 0
        '
        'sliderR
        '
        Me.sliderR.BackColor = System.Drawing.Color.Black
        Me.sliderR.Label = "R"
        Me.sliderR.Location = New System.Drawing.Point(385, 47)
        Me.sliderR.Maximum = 255
        Me.sliderR.Name = "sliderR"
        Me.sliderR.Size = New System.Drawing.Size(180, 30)
        Me.sliderR.TabIndex = 1
        Me.sliderR.Value = 0
        '
        'UIColorDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.Controls.Add(Me.cmdColorPicker)
        Me.Controls.Add(Me.lblHash)
        Me.Controls.Add(Me.txtHTML)
        Me.Controls.Add(Me.pRecent)
        Me.Controls.Add(Me.pPalette)
        Me.Controls.Add(Me.pctColor)
        Me.Controls.Add(Me.cColorBox)
        Me.Controls.Add(Me.sliderA)
        Me.Controls.Add(Me.sliderV)
        Me.Controls.Add(Me.sliderS)
        Me.Controls.Add(Me.sliderH)
        Me.Controls.Add(Me.sliderB)
        Me.Controls.Add(Me.sliderG)
        Me.Controls.Add(Me.sliderR)
        Me.Name = "UIColorDialog"
        Me.Size = New System.Drawing.Size(571, 389)
        CType(Me.pctColor, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents sliderR As UIColorSlider
    Friend WithEvents sliderG As UIColorSlider
    Friend WithEvents sliderB As UIColorSlider
    Friend WithEvents sliderV As UIColorSlider
    Friend WithEvents sliderS As UIColorSlider
    Friend WithEvents sliderH As UIColorSlider
    Friend WithEvents sliderA As UIColorSlider
    Friend WithEvents cColorBox As UIColorBox
    Friend WithEvents pctColor As System.Windows.Forms.PictureBox
    Friend WithEvents pPalette As UIColorPalette
    Friend WithEvents pRecent As UIColorPalette
    Friend WithEvents txtHTML As System.Windows.Forms.TextBox
    Friend WithEvents lblHash As System.Windows.Forms.Label
    Friend WithEvents cmdColorPicker As UIButton

End Class
