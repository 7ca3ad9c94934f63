Imports System.Net
Imports System.Text.RegularExpressions
Imports BrivoVik.Core
Imports BeldeVel.Core
Imports BeldeVel.Core.NETCore
Imports BeldeVel.Core.NETCore.Helpers
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.AutoSoftwareUpdate
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports NLog

''' <summary>
''' Shows the release notes for an available version and then guides the user through a panel that
''' changes by stage: a prompt asking whether to download, a download progress view, and a retry
''' prompt if the download fails. The constructor builds an HTML list from the release notes and
''' wires each child control's event to a handler here. Each handler either swaps the control shown
''' in pan_DynamicContent or sets Result and closes. The caller reads Result, and after
''' InstallUpdate it reads DownloadedFile to find the downloaded archive. Links in the notes appear
''' as anchors, but clicking one opens the external browser instead of the embedded view.
''' </summary>
Public Class UpdateSoftwareForm

    Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' The three stage controls are created once and reused, so a retry shows the same download
    ''' control instance again.
    ''' </summary>
    Private ReadOnly myAskUserToDownload As New AskUserToDownloadControl
    Private ReadOnly myDownloadSoftware As New DownloadSoftware
    Private ReadOnly myDownloadFailed As New DownloadFailedNotifcation
    Private mySoftwareVersionModel As SoftwareVersionModel
    ''' <summary>
    ''' Assigned only when a download starts, so it stays Nothing if the form closes before the user
    ''' chooses Yes.
    ''' </summary>
    Private myDownloadedFile As String
    ''' <summary>
    ''' Defaults to RemindLater, so any close that skips the handlers below, such as the window's
    ''' own close button, reports RemindLater.
    ''' </summary>
    Public Property Result As AutoUpdateFormResult = AutoUpdateFormResult.RemindLater
    Public ReadOnly Property DownloadedFile As String
        Get
            Return myDownloadedFile
        End Get
    End Property

    Public Enum AutoUpdateFormResult
        TurnOffAutoUpdate
        RemindLater
        InstallUpdate
    End Enum

    Public Sub New(ByVal aSoftwareVersionModel As SoftwareVersionModel)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        mySoftwareVersionModel = aSoftwareVersionModel

        ' Only the prompt is shown at first; the other controls are added to the panel when their
        ' stage is reached.
        Me.pan_DynamicContent.Controls.Add(Me.myAskUserToDownload)
        Me.myAskUserToDownload.Dock = DockStyle.Fill
        AddHandler myAskUserToDownload.UserChoiceMade, AddressOf HandleUserDownloadChoiceMade

        ' Handlers are attached once here rather than on each stage change, so repeated retries do
        ' not add duplicate subscriptions.
        AddHandler myDownloadSoftware.DownloadFinished, AddressOf HandleDownloadFinished

        AddHandler myDownloadFailed.UserChoiceMade, AddressOf HandleUserRetryChoiceMade

        Dim ReleaseNotes = "<html><style>body {font-family : ""Segoe UI""}</style><body>"

        ReleaseNotes &= "<h2>Version " & mySoftwareVersionModel.SoftwareVersion & " - " & mySoftwareVersionModel.ReleaseDate.ToLongDateString & "</h2>"

        ReleaseNotes &= "<ul>"
        ' Three passes over the same list group the notes as features, then bug fixes, then plain
        ' notes, keeping the original order inside each group; a note with any other type value is
        ' left out.
        For i = 0 To mySoftwareVersionModel.ReleaseNotes.Count - 1
            If mySoftwareVersionModel.ReleaseNotes(i).ReleaseNoteType = eReleaseNoteType.Feature Then
                ReleaseNotes &= "<li>FEATURE: " & ConvertLinksToHTML(mySoftwareVersionModel.ReleaseNotes(i).ReleaseNoteText) & "</li>"
            End If
        Next
        For i = 0 To mySoftwareVersionModel.ReleaseNotes.Count - 1
            If mySoftwareVersionModel.ReleaseNotes(i).ReleaseNoteType = eReleaseNoteType.BugFix Then
                ReleaseNotes &= "<li>BUG FIX: " & ConvertLinksToHTML(mySoftwareVersionModel.ReleaseNotes(i).ReleaseNoteText) & "</li>"
            End If
        Next
        For i = 0 To mySoftwareVersionModel.ReleaseNotes.Count - 1
            If mySoftwareVersionModel.ReleaseNotes(i).ReleaseNoteType = eReleaseNoteType.Note Then
                ReleaseNotes &= "<li>NOTE: " & ConvertLinksToHTML(mySoftwareVersionModel.ReleaseNotes(i).ReleaseNoteText) & "</li>"
            End If
        Next
        ReleaseNotes &= "</ul></body></html>"

        Me.WebView1.LoadHtml(ReleaseNotes, "")

    End Sub

    ''' <summary>
    ''' Every navigation is cancelled, including clicks on release-note links, so the embedded view
    ''' always stays on the generated page.
    ''' </summary>
    Private Sub WebView_BeforeNavigate(sender As Object, e As EO.WebBrowser.BeforeNavigateEventArgs) Handles WebView1.BeforeNavigate
        Dim selectedLink As String = e.NewUrl

        ' Cancelling before the checks means rejected targets, such as a relative path or a mailto
        ' address, are blocked as well as opened ones.
        e.Cancel = True

        Dim linkUri As Uri = Nothing
        ' Only absolute http or https URLs are passed to the shell to open in the default browser.
        If Not Uri.TryCreate(selectedLink, UriKind.Absolute, linkUri) OrElse
           Not (linkUri.Scheme = Uri.UriSchemeHttp OrElse linkUri.Scheme = Uri.UriSchemeHttps) Then
            Return
        End If

        Try
            ' If the shell cannot start, the failure is logged and the URL is shown so the user
            ' can open it by hand.
            ProcessHelpers.StartProcessWithShell(selectedLink)
        Catch ex As Exception
            logger.Error(ex, "{7F58E14F-2C13-45F8-923E-40BB1BB975B6}", $"Unable to open browser to view link: {e.NewUrl}")
            MessageBox.Show($"Unable to launch the Help web page. Please open an Internet browser and load the page {e.NewUrl}", "Cannot launch Help", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The text part may not contain square brackets and the url part may not contain parentheses,
    ''' so a URL holding "(" is not converted. For example, "[help](page.htm)" becomes an anchor
    ''' with href page.htm and the text help.
    ''' </summary>
    Private Shared MarkdownLinkRegex As Regex = New Regex("\[(?<text>[^\[\]]+)\]\((?<url>[^\(\)]+)\)", RegexOptions.Compiled)

    ''' <summary>
    ''' Text with no matching link pattern is returned unchanged.
    ''' </summary>
    Public Shared Function ConvertLinksToHTML(ByVal markdown As String) As String
        Return MarkdownLinkRegex.Replace(markdown, Function(ByVal m As Match) _
                                                           String.Format("<a href=""{0}"">{1}</a>", _
                                                                         m.Groups("url").Value, _
                                                                         m.Groups("text").Value))
    End Function

    ''' <summary>
    ''' Yes moves to the download stage, while the other two choices record a Result and close the
    ''' form.
    ''' </summary>
    Private Sub HandleUserDownloadChoiceMade(aDownloadChoice As AskUserToDownloadControl.DownloadChoice)

        Select Case aDownloadChoice
            Case AskUserToDownloadControl.DownloadChoice.Yes
                SetupForDownloadSoftware()
            Case AskUserToDownloadControl.DownloadChoice.RemindLater
                Me.Result = AutoUpdateFormResult.RemindLater
                Me.Close()
            Case AskUserToDownloadControl.DownloadChoice.DoNotAskAgain
                Me.Result = AutoUpdateFormResult.TurnOffAutoUpdate
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Swaps the prompt for the progress control and starts the download into the temp folder.
    ''' Progress and completion callbacks go to the download control, and HandleDownloadFinished
    ''' responds when that control raises DownloadFinished. The catch only covers exceptions thrown
    ''' while starting the download, and the progress control stays on screen afterwards.
    ''' </summary>
    Private Sub SetupForDownloadSoftware()
        Me.pan_DynamicContent.Controls.Clear()
        Me.pan_DynamicContent.Controls.Add(Me.myDownloadSoftware)
        Me.myDownloadSoftware.Dock = DockStyle.Fill

        Try
            ' The name depends only on the version, so version 2.3.1 ends in _v2.3.1.zip, and a
            ' retry writes to the same path.
            myDownloadedFile = IO.Path.Combine(IO.Path.GetTempPath(), $"BrivoVik_v{mySoftwareVersionModel.SoftwareVersion}.zip")

            NetworkFunctions.DownloadFileWithProgress(mySoftwareVersionModel.DownloadLink,
                                                      myDownloadedFile,
                                                      AddressOf myDownloadSoftware.HandleDownloadProgressChanged,
                                                      AddressOf myDownloadSoftware.HandleDownloadCompleted,
                                                      Nothing)
        Catch ex As Exception
            logger.Error(ex, "{3F97DD39-643F-4690-A559-B0D11BBB3FF5}", "Error downloading HH update")
            MessageBox.Show("There was an error downloading the update.", "Error downloading update", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' On success the form closes with InstallUpdate. On failure the retry notification replaces
    ''' the progress view.
    ''' </summary>
    Private Sub HandleDownloadFinished(aSuccessful As Boolean)
        If aSuccessful = True Then
            Me.Result = AutoUpdateFormResult.InstallUpdate
            Me.Close()
        Else
            Me.pan_DynamicContent.Controls.Clear()
            Me.myDownloadFailed.Dock = DockStyle.Fill
            Me.pan_DynamicContent.Controls.Add(Me.myDownloadFailed)
        End If
    End Sub

    ''' <summary>
    ''' The retry control reports the same DownloadChoice values. Yes restarts the download to the
    ''' same file, and RemindLater closes the form.
    ''' </summary>
    Private Sub HandleUserRetryChoiceMade(aDownloadChoice As AskUserToDownloadControl.DownloadChoice)

        Select Case aDownloadChoice
            Case AskUserToDownloadControl.DownloadChoice.Yes
                SetupForDownloadSoftware()
            Case AskUserToDownloadControl.DownloadChoice.RemindLater
                Me.Result = AutoUpdateFormResult.RemindLater
                Me.Close()
            Case AskUserToDownloadControl.DownloadChoice.DoNotAskAgain

        End Select
    End Sub

    ''' <summary>
    ''' Sends an uncached HEAD request with automatic redirects turned off and follows a redirect
    ''' status by recursing on its Location header. Otherwise it reads the name from
    ''' content-disposition, so attachment; filename="setup.zip" gives setup.zip once the
    ''' surrounding quotes are removed. Constructing the Uri throws if the url is not absolute.
    ''' </summary>
    Private Function GetFileName(ByVal url As String) As String
        Dim fileName As String = String.Empty

        Dim httpUri = New Uri(url)
        If httpUri.Scheme.Equals(Uri.UriSchemeHttp) OrElse httpUri.Scheme.Equals(Uri.UriSchemeHttps) Then
            Dim request = CType(WebRequest.Create(httpUri), HttpWebRequest)
            request.CachePolicy = New System.Net.Cache.HttpRequestCachePolicy(System.Net.Cache.HttpRequestCacheLevel.NoCacheNoStore)
            request.Method = "HEAD"
            request.AllowAutoRedirect = False
            Using rsp = CType(request.GetResponse(), HttpWebResponse)
            If rsp.StatusCode.Equals(HttpStatusCode.Found) OrElse rsp.StatusCode.Equals(HttpStatusCode.Moved) OrElse rsp.StatusCode.Equals(HttpStatusCode.Moved) Then
                If rsp.Headers("Location") IsNot Nothing Then
                    Dim redirectUri = rsp.Headers("Location")
                    Return GetFileName(redirectUri)
                End If
            End If
            Dim contentDispositionHead = rsp.Headers("content-disposition")
            If Not String.IsNullOrEmpty(contentDispositionHead) Then
                Dim indexOf = contentDispositionHead.IndexOf("filename=", StringComparison.CurrentCultureIgnoreCase)
                If indexOf >= 0 Then fileName = contentDispositionHead.Substring(indexOf + "filename=".Length)
                If fileName.StartsWith("""") AndAlso fileName.EndsWith("""") Then fileName = fileName.Substring(1, fileName.Length - 2)
            End If
            End Using
        End If
        If String.IsNullOrEmpty(fileName) Then
            ' This fallback also applies when the scheme is not http or https. For example, a
            ' LocalPath of /files/app.zip gives app.zip.
            fileName = IO.Path.GetFileName(httpUri.LocalPath)
        End If

        Return fileName
    End Function

End Class
