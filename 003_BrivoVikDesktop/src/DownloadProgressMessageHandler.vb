' Shows HTTP download progress on a wait form's progress bar. The handler wraps a new
' HttpClientHandler, listens to its own receive-progress event and passes each percentage to
' SetProgress.
Imports System.Net.Http
Imports System.Net.Http.Handlers
Imports System.Net.Http.Formatting

Public Class DownloadProgressMessageHandler
    Inherits ProgressMessageHandler
    Private myPleaseWaitForm As PleaseWaitForm
    Public Sub New(waitForm As PleaseWaitForm)
        MyBase.New(New HttpClientHandler())
        myPleaseWaitForm = waitForm
        AddHandler MyBase.HttpReceiveProgress, AddressOf HandleClientProgress
    End Sub
    Private Sub HandleClientProgress(ByVal sender As Object, ByVal e As HttpProgressEventArgs)
        SetProgress(e.ProgressPercentage)
    End Sub
    Delegate Sub SetProgressCallback(ByVal progress As Integer)

    Public Sub SetProgress(ByVal progress As Integer)
        ' Progress events can arrive off the UI thread, so the call is re-entered on the form's
        ' thread through Invoke before the bar is touched.
        If myPleaseWaitForm.InvokeRequired Then
            myPleaseWaitForm.Invoke(New SetProgressCallback(AddressOf Me.SetProgress), New Object() {progress})
        Else
            myPleaseWaitForm.ProgressBar.Value = progress
        End If
    End Sub
End Class
