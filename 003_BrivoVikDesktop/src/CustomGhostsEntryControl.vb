' Binds a list of CustomGhost objects to the dgv_Ghosts grid so rows can be added, edited and
' deleted, and raises CustomGhostsChanged after an edit ends, a checkbox toggles, a row validates,
' rows are removed or XML is loaded. Cell validation blocks a DisplayName that another row already
' uses, and turns non-numeric Multiplier or Offset text into 0. SaveToXML writes the list under a
' CustomGhosts element, and LoadFromXML rebuilds it from one, with each CustomGhost reading and
' writing its own Ghost child.
Imports System.ComponentModel
Imports System.Xml
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers

Public Class CustomGhostsEntryControl

    ''' <summary>
    ''' The grid's data source, so grid edits, additions and removals land directly in this public
    ''' list.
    ''' </summary>
    Public CustomGhosts As New BindingList(Of CustomGhost)
    Public Event CustomGhostsChanged As EventHandler(Of EventArgs)

    Public Sub New()
        InitializeComponent()
        Me.Dock = DockStyle.Fill
        Me.BackColor = Color.Transparent
        CustomGhosts.AllowNew = True
        CustomGhosts.AllowRemove = True
        CustomGhosts.AllowEdit = True

        dgv_Ghosts.DataSource = CustomGhosts
        AddHandler dgv_Ghosts.CellValidating, AddressOf HandleDGVCellValidating

        AddHandler dgv_Ghosts.RowValidated, AddressOf HandleRowValidated
        AddHandler dgv_Ghosts.RowsRemoved, AddressOf HandleRowRemoved
        AddHandler dgv_Ghosts.KeyDown, AddressOf HandleKeyDown
        AddHandler dgv_Ghosts.CurrentCellDirtyStateChanged, AddressOf HandleCheckboxDirtyStateChanged
        AddHandler dgv_Ghosts.CellEndEdit, AddressOf HandleCellEndEdit


    End Sub

    Private Sub HandleDGVCellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs)
        Dim aColumn = DirectCast(sender, DataGridView).Columns(e.ColumnIndex)

        If aColumn.DataPropertyName = "DisplayName" Then

            Dim newValue = e.FormattedValue.ToString()
            Dim rowID = DirectCast(DirectCast(sender, DataGridView).Rows(e.RowIndex).DataBoundItem, CustomGhost)

            ' Compares by reference so a row keeps its own name without matching itself. If rows
            ' are "A" and "B" and the second is changed to "A", the first row matches, and the
            ' edit is cancelled so the cell stays in edit mode. The check only applies when the
            ' row has a bound CustomGhost.
            If DirectCast(DirectCast(sender, DataGridView).DataSource, BindingList(Of CustomGhost)).Where(Function(x) x.DisplayName = newValue AndAlso Not ReferenceEquals(x, rowID)).Count > 0 AndAlso rowID IsNot Nothing Then
                DirectCast(sender, DataGridView).Rows(e.RowIndex).ErrorText = "Each ID must be unique"
                e.Cancel = True
            Else
                DirectCast(sender, DataGridView).Rows(e.RowIndex).ErrorText = String.Empty
            End If

        ElseIf aColumn.DataPropertyName = "Multiplier" OrElse
           aColumn.DataPropertyName = "Offset" Then
            Dim newValue = e.FormattedValue.ToString()
            If StringValueIsValid(newValue) = False Then
                Dim aDGV As DataGridView = DirectCast(sender, DataGridView)
                ' The edit is not cancelled, so non-numeric text is swapped for "0" before commit.
                ' Entering "x" therefore stores 0.
                If aDGV.EditingControl IsNot Nothing Then aDGV.EditingControl.Text = "0"
            End If
        End If
    End Sub

    Private Sub HandleCellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        ' Commits first so the bound CustomGhost already holds the new value when listeners handle
        ' the event.
        DirectCast(sender, DataGridView).CommitEdit(DataGridViewDataErrorContexts.Commit)
        RaiseEvent CustomGhostsChanged(Me, EventArgs.Empty)
    End Sub


    ''' <summary>
    ''' A checkbox toggle stays uncommitted until the cell loses focus, so it is committed here at
    ''' once and listeners see the new state immediately.
    ''' </summary>
    Private Sub HandleCheckboxDirtyStateChanged(ByVal sender As Object, e As EventArgs)

        Dim dataGridView = DirectCast(sender, DataGridView)
        Dim checkBoxColumn = TryCast(dataGridView.CurrentCell?.OwningColumn, DataGridViewCheckBoxColumn)

        If dataGridView.IsCurrentCellDirty AndAlso checkBoxColumn IsNot Nothing Then

            dataGridView.CommitEdit(DataGridViewDataErrorContexts.Commit)
            RaiseEvent CustomGhostsChanged(Me, EventArgs.Empty)
        End If

    End Sub

    ''' <summary>
    ''' Any text Double.TryParse accepts in the current culture counts as valid.
    ''' </summary>
    Protected Function StringValueIsValid(ByVal aValue As String) As Boolean
        Dim result As Double
        If Double.TryParse(aValue, result) = False Then
            Return False
        End If
        Return True
    End Function

    Private Sub HandleRowValidated(sender As Object, e As DataGridViewCellEventArgs)
        ' Handle the row validated event
        RaiseEvent CustomGhostsChanged(Me, New EventArgs())
    End Sub

    Private Sub HandleRowRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs)
        RaiseEvent CustomGhostsChanged(Me, New EventArgs())
    End Sub

    Private Sub HandleKeyDown(sender As Object, e As KeyEventArgs)
        Dim DGV = DirectCast(sender, DataGridView)
        ' Only acts outside edit mode, so Delete inside a cell still edits its text.
        If DGV.IsCurrentCellInEditMode = False AndAlso e.KeyCode = Keys.Delete Then
            ' Check if any cells are selected
            If DGV.SelectedCells.Count > 0 Then

                ' Ask for confirmation before removing the rows
                Dim result As DialogResult = MessageBox.Show("Are you sure you want to delete the selected rows?", "Confirm delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If result = DialogResult.Yes Then
                    Dim aList As New List(Of DataGridViewRow)
                    ' Several selected cells can share one row, so rows are collected once each to
                    ' avoid removing a row twice.
                    For Each aCell As DataGridViewCell In DGV.SelectedCells
                        If aList.Contains(aCell.OwningRow) = False Then aList.Add(aCell.OwningRow)
                    Next
                    For Each aRow As DataGridViewRow In aList
                        If aRow.IsNewRow = False Then
                            ' The index is read at removal time, so earlier removals that shift
                            ' rows do no harm. Each removal raises RowsRemoved, which fires
                            ' CustomGhostsChanged.
                            DGV.Rows.RemoveAt(aRow.Index)
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends a new CustomGhosts element on each call, so calling it twice on one element writes
    ''' the list twice.
    ''' </summary>
    Public Sub SaveToXML(anElem As XmlElement)
        Dim ghostElem = anElem.OwnerDocument.CreateElement("CustomGhosts")
        anElem.AppendChild(ghostElem)

        For Each kvp In CustomGhosts
            Dim gElem = anElem.OwnerDocument.CreateElement("Ghost")
            ghostElem.AppendChild(gElem)
            kvp.SaveToXML(gElem)
        Next
    End Sub

    Public Sub LoadFromXML(anElem As XmlElement)
        For Each aChildNode As XmlElement In anElem.ChildNodes
            Select Case aChildNode.Name
                Case "CustomGhosts"
                    ' The list is cleared only when a CustomGhosts child exists, so XML without
                    ' one leaves the current ghosts in place.
                    CustomGhosts.Clear()
                    For Each gElem As XmlElement In aChildNode.ChildNodes
                        Select Case gElem.Name
                            Case "Ghost"
                                Dim aGhost As New CustomGhost()
                                aGhost.LoadFromXML(gElem)
                                CustomGhosts.Add(aGhost)
                        End Select
                    Next
            End Select
        Next

        ' Raised even when nothing was loaded.
        RaiseEvent CustomGhostsChanged(Me, New EventArgs())
    End Sub
End Class
