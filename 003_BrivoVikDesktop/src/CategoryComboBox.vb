' Grid cell combo-box editor bound to the passed sequence, limited to choosing list items, with
' type-ahead completion against them.
Imports DevComponents.DotNetBar.SuperGrid

Public Class CategoryComboBox : Inherits GridComboBoxExEditControl

    Public Sub New(orderArray As System.Collections.IEnumerable)

        DataSource = orderArray
        DropDownStyle = ComboBoxStyle.DropDownList

        AutoCompleteSource = AutoCompleteSource.ListItems
        AutoCompleteMode = AutoCompleteMode.SuggestAppend

    End Sub

End Class
