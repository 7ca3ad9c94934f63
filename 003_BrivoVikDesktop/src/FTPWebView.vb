''' <summary>
''' The FTP/WebDAV folder picker: shows the server's folder pages in WebView1; the user browses to a
''' folder and confirms with OK, and the caller reads the chosen folder from WebView1.Url.
''' </summary>
Public Class FTPWebView
    Inherits Form

    Public ReadOnly Property WebView1 As New EO.WebBrowser.WebView

    Private ReadOnly WebControl1 As New EO.WinForm.WebControl
    Private ReadOnly btn_OK As New Button
    Private ReadOnly btn_Cancel As New Button

    Public Sub New()
        Text = "Select folder"
        Size = New Size(800, 600)
        StartPosition = FormStartPosition.CenterParent

        WebControl1.WebView = WebView1
        WebControl1.Dock = DockStyle.Fill

        Dim aButtonPanel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 35}
        btn_Cancel.Text = "Cancel"
        btn_Cancel.DialogResult = DialogResult.Cancel
        btn_OK.Text = "OK"
        btn_OK.DialogResult = DialogResult.OK
        aButtonPanel.Controls.Add(btn_Cancel)
        aButtonPanel.Controls.Add(btn_OK)

        Controls.Add(WebControl1)
        Controls.Add(aButtonPanel)
        AcceptButton = btn_OK
        CancelButton = btn_Cancel
    End Sub

End Class
