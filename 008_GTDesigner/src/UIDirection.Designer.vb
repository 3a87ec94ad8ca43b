<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UIDirection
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
        Me.cmdTop = New System.Windows.Forms.Button()
        Me.cmdTopLeft = New System.Windows.Forms.Button()
        Me.cmdTopRight = New System.Windows.Forms.Button()
        Me.cmdBottomRight = New System.Windows.Forms.Button()
        Me.cmdBottomLeft = New System.Windows.Forms.Button()
        Me.cmdBottom = New System.Windows.Forms.Button()
        Me.cmdRight = New System.Windows.Forms.Button()
        Me.cmdLeft = New System.Windows.Forms.Button()
        Me.cmdCenter = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdTop
        '
        Me.cmdTop.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.cmdTop.ForeColor = System.Drawing.Color.Gray
        Me.cmdTop.Location = New System.Drawing.Point(30, -1)
        Me.cmdTop.Name = "cmdTop"
        Me.cmdTop.Size = New System.Drawing.Size(25, 25)
        Me.cmdTop.TabIndex = 0
        Me.cmdTop.Text = "ê"
        Me.cmdTop.UseVisualStyleBackColor = True
        '
        'cmdTopLeft
        '
        Me.cmdTopLeft.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.cmdTopLeft.ForeColor = System.Drawing.Color.Gray
        Me.cmdTopLeft.Location = New System.Drawing.Point(3, -1)
        Me.cmdTopLeft.Name = "cmdTopLeft"
        Me.cmdTopLeft.Size = New System.Drawing.Size(25, 25)
        Me.cmdTopLeft.TabIndex = 1
        Me.cmdTopLeft.Text = "î"
        Me.cmdTopLeft.UseVisualStyleBackColor = True
        '
        'cmdTopRight
        '
        Me.cmdTopRight.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.cmdTopRight.ForeColor = System.Drawing.Color.Gray
        Me.cmdTopRight.Location = New System.Drawing.Point(57, -1)
        Me.cmdTopRight.Name = "cmdTopRight"
        Me.cmdTopRight.Size = New System.Drawing.Size(25, 25)
        Me.cmdTopRight.TabIndex = 2
        Me.cmdTopRight.Text = "í"
        Me.cmdTopRight.UseVisualStyleBackColor = True
        '
        'cmdBottomRight
        '
        Me.cmdBottomRight.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.cmdBottomRight.ForeColor = System.Drawing.Color.Gray
        Me.cmdBottomRight.Location = New System.Drawing.Point(57, 47)
        Me.cmdBottomRight.Name = "cmdBottomRight"
        Me.cmdBottomRight.Size = New System.Drawing.Size(25, 25)
        Me.cmdBottomRight.TabIndex = 5
        Me.cmdBottomRight.Text = "ë"
        Me.cmdBottomRight.UseVisualStyleBackColor = True
        '
        'cmdBottomLeft
        '
        Me.cmdBottomLeft.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.cmdBottomLeft.ForeColor = System.Drawing.Color.Gray
        Me.cmdBottomLeft.Location = New System.Drawing.Point(3, 47)
        Me.cmdBottomLeft.Name = "cmdBottomLeft"
        Me.cmdBottomLeft.Size = New System.Drawing.Size(25, 25)
        Me.cmdBottomLeft.TabIndex = 4
        Me.cmdBottomLeft.Text = "ì"
        Me.cmdBottomLeft.UseVisualStyleBackColor = True
        '
        'cmdBottom
        '
        Me.cmdBottom.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.cmdBottom.ForeColor = System.Drawing.Color.Gray
        Me.cmdBottom.Location = New System.Drawing.Point(30, 47)
        Me.cmdBottom.Name = "cmdBottom"
        Me.cmdBottom.Size = New System.Drawing.Size(25, 25)
        Me.cmdBottom.TabIndex = 3
        Me.cmdBottom.Text = "é"
        Me.cmdBottom.UseVisualStyleBackColor = True
        '
        'cmdRight
        '
        Me.cmdRight.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.cmdRight.ForeColor = System.Drawing.Color.Gray
        Me.cmdRight.Location = New System.Drawing.Point(57, 23)
        Me.cmdRight.Name = "cmdRight"
        Me.cmdRight.Size = New System.Drawing.Size(25, 25)
        Me.cmdRight.TabIndex = 7
        Me.cmdRight.Text = "ç"
        Me.cmdRight.UseVisualStyleBackColor = True
        '
        'cmdLeft
        '
        Me.cmdLeft.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.cmdLeft.ForeColor = System.Drawing.Color.Gray
        Me.cmdLeft.Location = New System.Drawing.Point(3, 23)
        Me.cmdLeft.Name = "cmdLeft"
        Me.cmdLeft.Size = New System.Drawing.Size(25, 25)
        Me.cmdLeft.TabIndex = 6
        Me.cmdLeft.Text = "è"
        Me.cmdLeft.UseVisualStyleBackColor = True
        '
        'cmdCenter
        '
        Me.cmdCenter.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.cmdCenter.ForeColor = System.Drawing.Color.Gray
        Me.cmdCenter.Location = New System.Drawing.Point(30, 23)
        Me.cmdCenter.Name = "cmdCenter"
        Me.cmdCenter.Size = New System.Drawing.Size(25, 25)
        Me.cmdCenter.TabIndex = 8
        Me.cmdCenter.Text = "l"
        Me.cmdCenter.UseVisualStyleBackColor = True
        '
        'UIDirection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.cmdCenter)
        Me.Controls.Add(Me.cmdRight)
        Me.Controls.Add(Me.cmdLeft)
        Me.Controls.Add(Me.cmdBottomRight)
        Me.Controls.Add(Me.cmdBottomLeft)
        Me.Controls.Add(Me.cmdBottom)
        Me.Controls.Add(Me.cmdTopRight)
        Me.Controls.Add(Me.cmdTopLeft)
        Me.Controls.Add(Me.cmdTop)
        Me.Name = "UIDirection"
        Me.Size = New System.Drawing.Size(86, 77)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdTop As System.Windows.Forms.Button
    Friend WithEvents cmdTopLeft As System.Windows.Forms.Button
    Friend WithEvents cmdTopRight As System.Windows.Forms.Button
    Friend WithEvents cmdBottomRight As System.Windows.Forms.Button
    Friend WithEvents cmdBottomLeft As System.Windows.Forms.Button
    Friend WithEvents cmdBottom As System.Windows.Forms.Button
    Friend WithEvents cmdRight As System.Windows.Forms.Button
    Friend WithEvents cmdLeft As System.Windows.Forms.Button
    Friend WithEvents cmdCenter As System.Windows.Forms.Button

End Class
