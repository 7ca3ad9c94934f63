' Dialog that asks for a new template project name and accepts it only if it is not blank and no
' folder of that name exists under BrivoVik\Template Projects in My Documents. The text box is
' bound to TemplateName, which the caller reads after an OK result, while Cancel closes without
' any check.
Imports System.IO
Public Class TemplateProjectNameForm
    Public Property TemplateName As String

    Public Sub New()
        InitializeComponent()
        ' The binding writes the typed text into TemplateName when the text box validates, and
        ' ValidateInput reads that property.
        tb_TemplateName.DataBindings.Add(New Binding("Text", Me, "TemplateName"))
    End Sub

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        If ValidateInput() Then
            DialogResult = DialogResult.OK
            Close()
        Else
            ' ValidateInput returns only a Boolean, so the blank check is repeated here to pick
            ' the message, and the dialog stays open for another try.
            If String.IsNullOrWhiteSpace(TemplateName) Then
                MessageBox.Show("Template name cannot be blank", "Invalid Template Name", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show("A template with that name already exists.", "Duplicate Template Name", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    Private Function ValidateInput() As Boolean
        If String.IsNullOrWhiteSpace(TemplateName) Then
            Return False
        End If

        ' Validate if the template name already exists
        Dim lProjectsDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\BrivoVik\Template Projects"
        lProjectsDirectory = lProjectsDirectory.TrimEnd("\"c)
        ' For example, the name Sprint is rejected if Template Projects\Sprint already exists as a
        ' directory, but a file with that name does not block it.
        If Directory.Exists(lProjectsDirectory & "\" & TemplateName) Then
            Return False
        End If

        Return True

    End Function

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
