''' <summary>
''' Turns each button click into one UserChoiceMade event carrying a DownloadChoice value, so a host
''' subscribes once and branches on Yes, RemindLater or DoNotAskAgain; the control keeps no state
''' and only raises the event.
''' </summary>
Public Class AskUserToDownloadControl

    Public Event UserChoiceMade(aDownloadChoice As DownloadChoice)

    Public Enum DownloadChoice
        Yes
        RemindLater
        DoNotAskAgain
    End Enum

    Private Sub btn_Yes_Click(sender As Object, e As EventArgs) Handles btn_Yes.Click
        RaiseEvent UserChoiceMade(DownloadChoice.Yes)
    End Sub

    Private Sub btn_Remind_Click(sender As Object, e As EventArgs) Handles btn_Remind.Click
        RaiseEvent UserChoiceMade(DownloadChoice.RemindLater)
    End Sub

    Private Sub btn_DoNotAsk_Click(sender As Object, e As EventArgs) Handles btn_DoNotAsk.Click
        RaiseEvent UserChoiceMade(DownloadChoice.DoNotAskAgain)
    End Sub

End Class
