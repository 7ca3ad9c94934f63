''' <summary>
''' Edits a file-path property in a property grid. It opens a save dialog when the property carries
''' SaveFileAttribute and an open dialog otherwise. The dialog is titled with the property's display
''' name, starts from the current value, and uses a FileDialogFilterAttribute filter string if one
''' is present. Without a context, provider or instance, it falls back to the base editor.
''' </summary>
Public Class FileNameEditor_PNG_JPG
    Inherits System.Windows.Forms.Design.FileNameEditor

    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        If context Is Nothing OrElse provider Is Nothing OrElse context.Instance Is Nothing Then
            Return MyBase.EditValue(provider, value)
        End If

        Dim fileDialog As FileDialog
        If context.PropertyDescriptor.Attributes(GetType(SaveFileAttribute)) Is Nothing Then
            fileDialog = New OpenFileDialog()
        Else
            fileDialog = New SaveFileDialog()
        End If

        fileDialog.Title = "Select " & context.PropertyDescriptor.DisplayName
        fileDialog.FileName = CStr(value)

        Dim filterAttribute As FileDialogFilterAttribute = CType(context.PropertyDescriptor.Attributes(GetType(FileDialogFilterAttribute)), FileDialogFilterAttribute)
        If filterAttribute IsNot Nothing Then
            fileDialog.Filter = filterAttribute.Filter
        End If

        ' On any result other than OK, the original value is returned unchanged.
        If fileDialog.ShowDialog() = DialogResult.OK Then
            value = fileDialog.FileName
        End If
        fileDialog.Dispose()
        Return value
    End Function
End Class

<AttributeUsage(AttributeTargets.Property)>
Public Class SaveFileAttribute
    Inherits Attribute
End Class

<AttributeUsage(AttributeTargets.Property)>
Public Class FileDialogFilterAttribute
    Inherits Attribute

    Private _filter As String

    Public ReadOnly Property Filter As String
        Get
            Return _filter
        End Get
    End Property

    Public Sub New(ByVal filter As String)
        _filter = filter
    End Sub
End Class
