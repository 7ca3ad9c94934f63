''' <summary>
''' Raises the same UserChoiceMade event type as AskUserToDownloadControl, so hosts can share one
''' handler; No is reported as RemindLater, and DoNotAskAgain is never raised here.
''' </summary>
Public Class DownloadFailedNotifcation

    Public Event UserChoiceMade(aDownloadChoice As AskUserToDownloadControl.DownloadChoice)

    Private Sub btn_Yes_Click(sender As Object, e As EventArgs) Handles btn_Yes.Click
        RaiseEvent UserChoiceMade(AskUserToDownloadControl.DownloadChoice.Yes)
    End Sub

    Private Sub btn_No_Click(sender As Object, e As EventArgs) Handles btn_No.Click
        RaiseEvent UserChoiceMade(AskUserToDownloadControl.DownloadChoice.RemindLater)
    End Sub

End Class
