' Edits a dictionary of names to HTML colour strings in a modal grid dialog, opened from a
' property grid through ColoursUiEditor. The editor passes the dictionary to ColoursForm, which
' turns each colour string into a ColourRow. It binds those rows to a two-column grid where names
' and colours can be edited, added and removed. Only when the dialog returns OK does the editor
' clear the original dictionary and refill it from the rows, so Cancel leaves it unchanged.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports BeldeVel.Core.NETStandard.Extensions
Imports DevComponents.DotNetBar.SuperGrid
Imports DevComponents.DotNetBar.SuperGrid.Style
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.WinForms.Helpers

Public Class ColoursForm
    Public Property Dictionary As SerializableStringDictionary
    ''' <summary>
    ''' Bound to the grid through myBS, so grid edits, adds and removes land here; the form never
    ''' writes back to Dictionary itself.
    ''' </summary>
    Public Property Rows As New HHBindingList(Of ColourRow)
    ''' <summary>
    ''' Header text for the name column; the constructor always overwrites this default before
    ''' AddColumns reads it.
    ''' </summary>
    Dim myColumnName As String = "Tyre Spec"
    Dim myBS As BindingSource

    Public Sub New(aDictionary As SerializableStringDictionary, aName As String, aColumnName As String)
        InitializeComponent()
        Me.Text = aName
        ' Spaces are stripped for the control name, e.g. "Car Makes" gives "CarMakesForm".
        Me.Name = aName.Replace(" ", "") & "Form"
        myColumnName = aColumnName
        Dictionary = aDictionary
        For Each k In Dictionary.Keys
            Dim hex = Dictionary(k)
            Dim c As Color = ColorFunctionsWinForms.GetColourFromHTMLString(hex)
            Rows.Add(New ColourRow(k, c))
        Next
        SuperGridControl1.PrimaryGrid.ShowRowHeaders = False
        SuperGridControl1.PrimaryGrid.AutoGenerateColumns = False
        SuperGridControl1.PrimaryGrid.ColumnAutoSizeMode = ColumnAutoSizeMode.Fill
        SuperGridControl1.PrimaryGrid.DefaultRowHeight = 0
        myBS = New BindingSource()
        myBS.DataSource = Rows
        SuperGridControl1.PrimaryGrid.DataSource = myBS
        ' AutoGenerateColumns is off, so only these two explicit columns bind to ColourRow's
        ' SpecName and SpecColour.
        AddColumns()
    End Sub

    Private Sub btn_Remove_Click(sender As Object, e As EventArgs) Handles btn_Remove.Click
        If SuperGridControl1.PrimaryGrid.SelectedCellCount = 0 AndAlso SuperGridControl1.PrimaryGrid.SelectedRowCount = 0 Then Exit Sub
        Dim scs = SuperGridControl1.PrimaryGrid.SelectedCells
        ' Only Yes deletes; No and Cancel both leave Rows untouched.
        If MessageBox.Show("Are you sure you want to delete the selected tyre specifications?", "Confirm Delete", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            ' Distinct data items are gathered first, so a row selected both whole and by cells is
            ' removed once, and Rows is not changed while the selections are being enumerated.
            Dim itemsTD As New List(Of ColourRow)
            For Each gridRow As GridRow In SuperGridControl1.PrimaryGrid.SelectedRows
                If itemsTD.Any(Function(x) ReferenceEquals(x, gridRow.DataItem)) Then Continue For
                itemsTD.Add(DirectCast(gridRow.DataItem, ColourRow))
            Next

            For Each gridCell As GridCell In SuperGridControl1.PrimaryGrid.SelectedCells
                If itemsTD.Any(Function(x) ReferenceEquals(x, gridCell.GridRow.DataItem)) Then Continue For
                itemsTD.Add(DirectCast(gridCell.GridRow.DataItem, ColourRow))
            Next
            For Each itemTD In itemsTD
                Rows.Remove(itemTD)
            Next
        End If
    End Sub
    Private Sub btn_Add_Click(sender As Object, e As EventArgs) Handles btn_Add.Click
        ' Every click adds the same default name, so repeated names can exist in the grid.
        Rows.Add(New ColourRow("New Spec", Color.Red))
    End Sub
#Region " Add Columns "
    Private Sub AddColumns()
        'Setup TyreSpec colour column
        Dim specColumn As New GridColumn()
        specColumn.EditorType = GetType(GridTextBoxXEditControl)
        specColumn.DataPropertyName = "SpecName"
        specColumn.HeaderText = myColumnName
        specColumn.CellStyles.[Default].Alignment = Alignment.MiddleCenter
        Dim colourColumn As New GridColumn()
        colourColumn.EditorType = GetType(GridColorPickerEditControl)
        colourColumn.DataPropertyName = "SpecColour"
        colourColumn.HeaderText = "Colour"
        colourColumn.ColumnSortMode = ColumnSortMode.NotSortable
        colourColumn.CellStyles.[Default].Alignment = Alignment.MiddleCenter
        SuperGridControl1.PrimaryGrid.Columns.Add(specColumn)
        SuperGridControl1.PrimaryGrid.Columns.Add(colourColumn)
    End Sub
#End Region ' Add Columns

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        ' Setting DialogResult closes the modal form; EditValue applies the rows only on OK.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
End Class

Public Class ColourRow
    Public Property SpecName As String
    Public Property SpecColour As Color
    Public Sub New(specName As String, specColour As Color)
        Me.SpecName = specName
        Me.SpecColour = specColour

    End Sub
End Class

''' <summary>
''' Property-grid editor that opens ColoursForm modally for a SerializableStringDictionary value.
''' </summary>
Public Class ColoursUiEditor
    Inherits UITypeEditor

    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle

        Return UITypeEditorEditStyle.Modal
    End Function

    Public Overrides Function GetPaintValueSupported(context As ITypeDescriptorContext) As Boolean

        Return False
    End Function

    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
        Dim colourDictionary As SerializableStringDictionary = value
        Dim title As String = "Tyre Spec"
        ' The provider is cast to an AdvTree Node, and its text picks the column header: e.g. "Car
        ' Makes Colours" contains "car makes" and gives "Car Make / Team", while any other text
        ' gives "Tyre Spec".
        If DirectCast(provider, DevComponents.AdvTree.Node).Text.ToLower.Contains("car makes") Then
            title = "Car Make / Team"
        Else
            title = "Tyre Spec"
        End If
        Dim f = New ColoursForm(colourDictionary, DirectCast(provider, DevComponents.AdvTree.Node).Text, title)
        If f.ShowDialog = DialogResult.OK Then
            ' The same dictionary instance is cleared and refilled, so the returned object is the
            ' one passed in.
            colourDictionary.Clear()
            For Each t As ColourRow In f.Rows
                ' For a repeated name only the first row is kept; later rows with that name are
                ' dropped.
                If Not colourDictionary.ContainsKey(t.SpecName) Then
                    colourDictionary.Add(t.SpecName, ColorFunctionsWinForms.GetHTMLOfColour(t.SpecColour))
                End If
            Next
        End If
        f.Dispose()
        ' Raised after every close of the dialog, OK or not, whenever car makes were being edited.
        If title = "Car Make / Team" Then
            UserOptions.GetInstance.RaiseEventUpdateOptionsSettingsContainer()
        End If
        Return colourDictionary
    End Function
    Public Overrides Sub PaintValue(e As PaintValueEventArgs)

        MyBase.PaintValue(e)
    End Sub
End Class
