' Supplies a drop-down editor for picking one of the tyre manufacturers listed on the
' CarProjectItem being edited. EditValue fills a list box, shows it through the editor service,
' and waits until the drop-down closes. The list's selection handler closes the drop-down, so the
' service is kept in a field where that handler can reach it.
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.ComponentModel

Public Class TyreTypeEditor
    Inherits UITypeEditor

    Private _editorService As IWindowsFormsEditorService

    Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.DropDown
    End Function

    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
        _editorService = provider.GetService(GetType(IWindowsFormsEditorService))

        Dim returnValue As Object

        Dim listBox As New ListBox
        listBox.SelectionMode = SelectionMode.One
        AddHandler listBox.SelectedValueChanged, AddressOf OnListBoxSelectedValueChanged

        listBox.DisplayMember = "TyreManufacturerName"

        ' Find all used classes and add to list
        Dim itemObject As CarProjectItem = CType(context.Instance, CarProjectItem)
        For Each tyreManu In itemObject.TyreManufacturerList
            Dim iSel As Integer = listBox.Items.Add(tyreManu)
            If tyreManu.Equals(value) = True Then
                listBox.SelectedIndex = iSel
            End If
        Next

        ' Blocks until the drop-down closes, either on a selection or when the user dismisses it.
        _editorService.DropDownControl(listBox)

        ' If nothing ends up selected, for instance when the current value was not in the list,
        ' the original value is kept.
        If listBox.SelectedItem Is Nothing Then
            returnValue = value
        Else
            returnValue = listBox.SelectedItem
        End If

        listBox.Dispose()

        Return returnValue

    End Function

    Private Sub OnListBoxSelectedValueChanged(sender As Object, e As EventArgs)
        _editorService.CloseDropDown()
    End Sub
End Class
