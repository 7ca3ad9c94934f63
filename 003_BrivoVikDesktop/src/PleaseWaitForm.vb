Imports System.Threading

Public Class PleaseWaitForm

#Region " Members "
    Private _programmaticClose As Boolean = False
    ''' <summary>
    ''' The caller supplies this source; the form only calls Cancel on it.
    ''' </summary>
    Private _cancellationToken As CancellationTokenSource
#End Region

#Region " Public Methods "

    Public Sub New(cancellationToken As CancellationTokenSource)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        MaximizeBox = False
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

        _cancellationToken = cancellationToken
        AddHandler FormClosing, AddressOf HandleFormClosing

    End Sub

    ''' <summary>
    ''' Shows a download's progress report on the bar, held within the bar's range.
    ''' </summary>
    Public Sub SetProgressValue(aProgressInfo As ProgressInfo)
        ProgressBar.Value = Math.Max(ProgressBar.Minimum, Math.Min(ProgressBar.Maximum, aProgressInfo.Percentage))
    End Sub

    Public Sub CloseWithoutCancel()
        _programmaticClose = True
        Close()
    End Sub

    ''' <summary>
    ''' Only a user close cancels the token. A CloseWithoutCancel close clears the flag and skips
    ''' cancelling. Other close reasons never cancel.
    ''' </summary>
    Private Sub HandleFormClosing(sender As Object, e As FormClosingEventArgs)
        If _programmaticClose Then
            _programmaticClose = False
            Return
        End If

        If e.CloseReason = CloseReason.UserClosing Then
            _cancellationToken.Cancel()
        End If
    End Sub

#End Region

End Class
