' A grid control that binds to a list of single-string items, lets users add and delete rows, and
' raises ListUpdated only when the list's values really change. SetDataSource routes the list
' through a BindingSource, names columns as they are generated, supplies blank items for new rows
' and subscribes to list changes. The change handler compares the current values against the last
' recorded snapshot. StringContainer is the row item and saves its one Value to XML and loads it
' back.
Imports System.ComponentModel

Public Class SimpleDGV

    Public Sub New()
        MyBase.New

        InitializeComponent()

        BackgroundColor = Color.White
        RowHeadersVisible = False
        AllowUserToAddRows = True
        AllowUserToDeleteRows = True
        AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        AddHandler KeyDown, AddressOf HandleKeyDown
    End Sub

    Private Sub HandleKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim aDgv = CType(sender, DataGridView)
        ' The edit-mode check leaves Delete to the cell editor while a cell is being edited.
        If Not aDgv.IsCurrentCellInEditMode AndAlso e.KeyCode = Keys.Delete AndAlso aDgv.SelectedCells.Count() > 0 Then
            Dim result As DialogResult = MessageBox.Show("Are you sure you want to delete the selected rows?", "Confirm delete", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

            If (result = DialogResult.Yes) Then
                Dim RowsToDelete As List(Of DataGridViewRow) = New List(Of DataGridViewRow)
                For Each c As DataGridViewCell In aDgv.SelectedCells
                    ' Rows are collected without duplicates because several selected cells can
                    ' share a row. RowCount - 1 is the new-row placeholder shown because
                    ' AllowUserToAddRows is True, and it cannot be removed.
                    If Not RowsToDelete.Contains(c.OwningRow) AndAlso c.RowIndex < aDgv.RowCount - 1 Then
                        RowsToDelete.Add(c.OwningRow)
                    End If
                Next
                For Each r As DataGridViewRow In RowsToDelete
                    ' The row's Index is read again at removal time, so earlier removals that
                    ' shift later rows are accounted for.
                    aDgv.Rows.RemoveAt(r.Index)
                Next
            End If
        End If
    End Sub

    Public Event ListUpdated As EventHandler(Of EventArgs)
    Private myColumnNames() As String
    Public Sub SetDataSource(ByVal aList As BindingList(Of StringContainer),
                             ByVal aColumnNames() As String)

        myColumnNames = aColumnNames
        Dim aBindingSource As New BindingSource()
        aBindingSource.DataSource = aList
        ' The handler is attached before DataSource is assigned so the columns generated by
        ' binding get their headers.
        AddHandler ColumnAdded, AddressOf HandleCOlumnsAdded
        DataSource = aBindingSource
        aList.AllowNew = True
        aList.AllowRemove = True
        AddHandler aList.ListChanged, AddressOf HandleListChanged
        AddHandler aBindingSource.AddingNew, AddressOf HandleBindingSourceAddingNew

    End Sub
    Private Sub HandleCOlumnsAdded(sender As Object, e As DataGridViewColumnEventArgs)
        ' Columns beyond the supplied names keep their default header.
        If myColumnNames IsNot Nothing AndAlso e.Column.Index < myColumnNames.Count Then
            e.Column.HeaderText = myColumnNames(e.Column.Index)
        End If
    End Sub
    Private Sub HandleBindingSourceAddingNew(sender As Object, e As AddingNewEventArgs)
        ' Gives rows added through the grid an empty string instead of a null Value.
        e.NewObject = New StringContainer() With {
            .Value = ""
        }
    End Sub

    Private Sub HandleListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        Select Case e.ListChangedType
            Case ComponentModel.ListChangedType.ItemAdded,
                    ComponentModel.ListChangedType.ItemMoved,
                    ComponentModel.ListChangedType.ItemChanged,
                    ComponentModel.ListChangedType.ItemDeleted

                ' Add, move, change and delete events all lead here, but the event is raised only
                ' after the snapshot comparison finds a difference.
                If IsArrayDifferent(CType(sender, BindingList(Of StringContainer))) Then
                    myLastArray = CType(sender, BindingList(Of StringContainer)).Select(Function(x) x.Value).ToArray()
                    RaiseEvent ListUpdated(Me, New EventArgs)
                End If

        End Select
    End Sub
    Private Function IsArrayDifferent(ByVal aList As BindingList(Of StringContainer)) As Boolean
        ' Only the count and the presence of each old value are checked, so a pure reorder such as
        ' a,b becoming b,a returns False.
        If aList.Count <> myLastArray.Count Then
            Return True
        Else
            For Each s In myLastArray
                If aList.FirstOrDefault(Function(x) x.Value = s) Is Nothing Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function
    ''' <summary>
    ''' Starts empty, so the first item added differs by count.
    ''' </summary>
    Private myLastArray() As String = {}

End Class

''' <summary>
''' Property-change notification lets the BindingList report edits to Value as ItemChanged.
''' </summary>
<PropertyChanged.AddINotifyPropertyChangedInterface>
Public Class StringContainer
    Implements BeldeVel.Core.NETStandard.Helpers.ISaveableToXML
    Public Sub SaveToXML(anElement As Xml.XmlElement) Implements BeldeVel.Core.NETStandard.Helpers.ISaveableToXML.SaveToXML
        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "Value", Value, anElement)
    End Sub

    Public Sub LoadFromXML(anElement As Xml.XmlElement) Implements BeldeVel.Core.NETStandard.Helpers.ISaveableToXML.LoadFromXML
        For Each e As Xml.XmlElement In anElement.ChildNodes
            ' Child elements with other names are ignored.
            Select Case e.Name
                Case "Value"
                    Value = e.InnerText
            End Select
        Next
    End Sub

    Public Property Value As String
End Class
