Public Class OneDriveProjectDialog

    Private _targetFolder As String

    Public Sub New(targetFolder As String)

        ' Must be set before InitializeComponent, which builds the button tooltips from it.
        _targetFolder = targetFolder

        InitializeComponent()
        AddHandler btnCancel.Click, AddressOf Button_Click
    End Sub

    ' Button click handler
    Private Sub Button_Click(sender As Object, e As EventArgs)
        ' Set the dialog result to the button that was clicked
        Me.DialogResult = CType(sender, Button).DialogResult
        Me.Close()
    End Sub

End Class
