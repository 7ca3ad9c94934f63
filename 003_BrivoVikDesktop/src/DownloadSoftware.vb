' Shows the progress of a download in a progress bar and a label, and reports the result through
' DownloadFinished; the caller must attach both handlers to the download's progress and completion
' events.
Imports System.ComponentModel
Imports System.Net

Public Class DownloadSoftware

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        lbl_Percent.Text = ""
    End Sub

    Public Event DownloadFinished(aSuccessful As Boolean)

    Public Sub HandleDownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        ProgressBarX1.Value = e.ProgressPercentage
        Dim lPercent As Integer = e.ProgressPercentage
        ' Converts bytes to megabytes and rounds to a whole number, so 1,572,864 bytes shows as
        ' 2MB.
        Dim lTotal As Long = CLng(e.TotalBytesToReceive / 1024 ^ 2)
        Dim lTotalDownloaded As Long = CLng(e.BytesReceived / 1024 ^ 2)
        lbl_Percent.Text = lPercent & "% (" & lTotalDownloaded & "MB / " & lTotal & "MB)"
    End Sub

    Public Sub HandleDownloadCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        ' A cancelled download counts as failed, the same as one that ended with an error.
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            RaiseEvent DownloadFinished(False)
        Else
            RaiseEvent DownloadFinished(True)
        End If
    End Sub

End Class
