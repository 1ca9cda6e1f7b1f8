''' <summary>
''' Tells the user that signing in needs the WebView2 Runtime. Download opens the runtime's download
''' page in the default browser and closes with OK; Cancel closes with Cancel.
''' </summary>
Friend Class frmWebView2DownloadRequired
    Inherits Form

    Private WithEvents m_btnDownload As New Button With {.Text = "Download", .Location = New Point(160, 70)}
    Private m_btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(245, 70)}

    Public Sub New()
        Me.Controls.Add(New Label With {.Text = "Signing in needs the Microsoft Edge WebView2 Runtime, which is not installed.", .Location = New Point(12, 12), .Size = New Size(308, 45)})
        Me.Controls.Add(m_btnDownload)
        Me.Controls.Add(m_btnCancel)
        Me.AcceptButton = m_btnDownload
        Me.CancelButton = m_btnCancel
        Me.Text = "WebView2 Runtime required"
        Me.ClientSize = New Size(332, 105)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Sub m_btnDownload_Click(sender As Object, e As EventArgs) Handles m_btnDownload.Click
        Try
            Process.Start("https://developer.microsoft.com/microsoft-edge/webview2/")
        Catch ex As ComponentModel.Win32Exception
            ' No browser could be started (Mono on Linux opens no URL); the user's choice still stands.
        End Try
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
