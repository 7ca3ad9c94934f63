''' <summary>
''' Shows the progress (0 to 100) of a long task under a title. Main creates it before the task
''' starts, sets Progress while it runs and closes it when the task has finished.
''' </summary>
Public Class ProgressDialog
    Inherits Form

    Private myProgressBar As ProgressBar
    Private myIsModal As Boolean

    ''' <summary>
    ''' A dialog that is not modal is shown with Show while its caller works on, so it stays on top.
    ''' </summary>
    Public Sub New(aIsModal As Boolean, aTitle As String)
        myIsModal = aIsModal
        Text = aTitle
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        TopMost = Not myIsModal
        ClientSize = New Size(320, 50)

        myProgressBar = New ProgressBar With {.Minimum = 0, .Maximum = 100, .Location = New Point(12, 14), .Size = New Size(296, 22)}
        Controls.Add(myProgressBar)
    End Sub

    ''' <summary>
    ''' Percentage done; values outside 0 to 100 are held at the nearest end.
    ''' </summary>
    Public Property Progress As Integer
        Get
            Return myProgressBar.Value
        End Get
        Set(value As Integer)
            myProgressBar.Value = Math.Max(myProgressBar.Minimum, Math.Min(myProgressBar.Maximum, value))
        End Set
    End Property

End Class
