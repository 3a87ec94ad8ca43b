Imports System.ComponentModel
Imports System.Net

Public Class frmUpdate
    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below bind to the updater's events.
    ''' </summary>
    Private WithEvents m_Updater As Updater

    Private Sub frmUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Only UpdaterException is caught; on it all three buttons stay disabled and the message
        ' is shown, while other exception types leave the handler.
        Try
            m_Updater = New Updater
            lblInstalled.Text = "Installed version: " & m_Updater.InstalledVersion.ToString()
            lblCurrent.Text = "Current version: " & m_Updater.CurrentVersion.ToString()
            btnDownload.ExtraText = m_Updater.CurrentVersion.ToString()
            btnDownload.Enabled = True
            btnLaunch.Enabled = True
        Catch ex As UpdaterException
            lblStatus.Text = ex.Message
        End Try
    End Sub

    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        ' Disabled so a second download cannot start before this one ends; only a failed download
        ' turns it back on.
        btnDownload.Enabled = False
        lblStatus.Text = "Downloading..."
        m_Updater.Download()
    End Sub

    Private Sub m_Updater_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles m_Updater.DownloadProgressChanged
        ' ProgressPercentage runs 0 to 100, matching the bar's range.
        pbDownload.Value = e.ProgressPercentage
    End Sub

    Private Sub m_Updater_DownloadComplete(sender As Object, e As AsyncCompletedEventArgs) Handles m_Updater.DownloadComplete
        If (e.Error IsNot Nothing) Then
            lblStatus.Text = "Download failed: " & e.Error.Message
            btnDownload.Enabled = True
        Else
            ' Set to 100 because the last progress event may have reported less.
            pbDownload.Value = 100
            lblStatus.Text = "Download complete."
            btnInstall.Enabled = True
        End If
    End Sub

    Private Sub btnInstall_Click(sender As Object, e As EventArgs) Handles btnInstall.Click
        Try
            ' Install runs before the button is disabled, so a thrown UpdaterException leaves it
            ' enabled for another try.
            m_Updater.Install()
            btnInstall.Enabled = False
            lblStatus.Text = "Installing..."
        Catch ex As UpdaterException
            lblStatus.Text = ex.Message
        End Try
    End Sub

    ' The installer's exit is reported on a worker thread.
    Private Sub m_Updater_InstallComplete(sender As Object, e As EventArgs) Handles m_Updater.InstallComplete
        ' BeginInvoke queues the update on the form's thread without blocking the worker, so the
        ' form's handle must still exist when the event fires.
        BeginInvoke(Sub() lblStatus.Text = "Install complete.")
    End Sub

    Private Sub m_Updater_InstallError(sender As Object, e As EventArgs) Handles m_Updater.InstallError
        BeginInvoke(Sub()
                        lblStatus.Text = "Install failed."
                        ' Re-enabled so the user can retry the install.
                        btnInstall.Enabled = True
                    End Sub)
    End Sub

    Private Sub btnLaunch_Click(sender As Object, e As EventArgs) Handles btnLaunch.Click
        Try
            m_Updater.Launch()
        Catch ex As UpdaterException
            lblStatus.Text = ex.Message
        End Try
    End Sub
End Class
