''' <summary>
''' Asks before a worksheet tab closes. Yes closes it; No (or closing the form) keeps it.
''' </summary>
Public Class ConfirmCloseForm
    Inherits Form

    Public Sub New()
        Text = "Close Worksheet"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ' This height fits the label at the top and the buttons at y 52 to 77. The buttons end at
        ' x 288, leaving a 12-pixel right margin.
        ClientSize = New Size(300, 90)

        Dim aLabel As New Label With {.Text = "Do you want to close this worksheet?", .Location = New Point(12, 15), .AutoSize = True}
        Dim aYesButton As New Button With {.Text = "Yes", .DialogResult = DialogResult.Yes, .Location = New Point(132, 52), .Size = New Size(75, 25)}
        Dim aNoButton As New Button With {.Text = "No", .DialogResult = DialogResult.No, .Location = New Point(213, 52), .Size = New Size(75, 25)}
        Controls.Add(aLabel)
        Controls.Add(aYesButton)
        Controls.Add(aNoButton)
        ' Enter answers Yes and Escape answers No. Closing from the title bar returns Cancel
        ' rather than No.
        AcceptButton = aYesButton
        CancelButton = aNoButton
    End Sub

End Class
