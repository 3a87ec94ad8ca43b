<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdate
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblInstalled = New System.Windows.Forms.Label()
        Me.lblCurrent = New System.Windows.Forms.Label()
        Me.pbDownload = New System.Windows.Forms.ProgressBar()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnDownload = New vMixUpdate.UIButton()
        Me.btnInstall = New vMixUpdate.UIButton()
        Me.btnLaunch = New vMixUpdate.UIButton()
        Me.SuspendLayout()
        '
        'lblInstalled
        '
        Me.lblInstalled.Location = New System.Drawing.Point(12, 12)
        Me.lblInstalled.Name = "lblInstalled"
        Me.lblInstalled.Size = New System.Drawing.Size(360, 20)
        Me.lblInstalled.Text = "Installed version:"
        '
        'lblCurrent
        '
        Me.lblCurrent.Location = New System.Drawing.Point(12, 36)
        Me.lblCurrent.Name = "lblCurrent"
        Me.lblCurrent.Size = New System.Drawing.Size(360, 20)
        Me.lblCurrent.Text = "Current version:"
        '
        'pbDownload
        '
        Me.pbDownload.Location = New System.Drawing.Point(12, 64)
        Me.pbDownload.Name = "pbDownload"
        Me.pbDownload.Size = New System.Drawing.Size(360, 16)
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(12, 88)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(360, 40)
        '
        'btnDownload
        '
        Me.btnDownload.Enabled = False
        Me.btnDownload.Location = New System.Drawing.Point(12, 136)
        Me.btnDownload.Name = "btnDownload"
        Me.btnDownload.Size = New System.Drawing.Size(112, 40)
        Me.btnDownload.Text = "Download"
        '
        'btnInstall
        '
        Me.btnInstall.Enabled = False
        Me.btnInstall.Location = New System.Drawing.Point(136, 136)
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.Size = New System.Drawing.Size(112, 40)
        Me.btnInstall.Text = "Install"
        '
        'btnLaunch
        '
        Me.btnLaunch.Enabled = False
        Me.btnLaunch.Location = New System.Drawing.Point(260, 136)
        Me.btnLaunch.Name = "btnLaunch"
        Me.btnLaunch.Size = New System.Drawing.Size(112, 40)
        Me.btnLaunch.Text = "Launch"
        '
        'frmUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(384, 188)
        Me.Controls.Add(Me.lblInstalled)
        Me.Controls.Add(Me.lblCurrent)
        Me.Controls.Add(Me.pbDownload)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnDownload)
        Me.Controls.Add(Me.btnInstall)
        Me.Controls.Add(Me.btnLaunch)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmUpdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Update"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblInstalled As System.Windows.Forms.Label
    Friend WithEvents lblCurrent As System.Windows.Forms.Label
    Friend WithEvents pbDownload As System.Windows.Forms.ProgressBar
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnDownload As vMixUpdate.UIButton
    Friend WithEvents btnInstall As vMixUpdate.UIButton
    Friend WithEvents btnLaunch As vMixUpdate.UIButton
End Class
