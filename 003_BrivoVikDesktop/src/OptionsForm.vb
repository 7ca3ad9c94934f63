' Lets the user edit a list of scoreboard column options in a grid and change them in bulk, then
' close the form with OK or Cancel. The constructor fills a binding list from the caller's list
' and wires the grid events. Assigning the grid's DataSource triggers AddColumns, which builds
' every column by hand. Edits reach the option objects either through binding or through handlers
' that change them directly and then call Refresh. Reordering goes through
' RefreshColumnOrderValues, a sort, and UpdateRows, which restyles the rows and applies the search
' filter. Grid row indexes are used as indexes into the option list throughout, so the two must
' stay in the same order.
Imports BeldeVel.Core.NETStandard.Extensions
Imports BrivoVik.WinFormsControls
Imports BrivoVik.WinFormsControls.Scoreboards

''' <summary>
''' Each grid row shows one ScoreboardColumnOptions object. Options whose IsColumnInScoreboard is
''' False are greyed out and have no editable order. Delta cells can be edited only for options
''' marked IsDeltaAble.
''' </summary>
Public Class OptionsForm
    Inherits BaseHHForm

    ''' <summary>
    ''' Data source of the grid. Handlers index it with grid row indexes, so its order must match
    ''' the grid's row order. Every sort of it is followed by UpdateRows so the rows are restyled.
    ''' </summary>
    Private myListOfScoreboardOptions As New HHBindingList(Of ScoreboardColumnOptions)
    ''' <summary>
    ''' Car numbers offered both in the bulk reference combo box and in each row's Delta Reference
    ''' drop-down.
    ''' </summary>
    Private myArrayOfCarNumbers() As String
    ''' <summary>
    ''' Current filter text. The empty start value matches every row, because any string contains
    ''' the empty string.
    ''' </summary>
    Private myColumnSearchTerm As String = ""

    ''' <summary>
    ''' Reads and writes the application setting directly, with no backing field, so the bound
    ''' checkbox changes the setting as soon as it is toggled.
    ''' </summary>
    Public Property EnableSmartColumnNameCompletion As Boolean
        Get
            Return My.Settings.EnableSmartColumnNameCompletion
        End Get
        Set(value As Boolean)
            My.Settings.EnableSmartColumnNameCompletion = value
        End Set
    End Property

    Public Property ColumnSearchTerm As String
        Get
            Return myColumnSearchTerm
        End Get
        Set(value As String)
            ' Refilters only when the text really changes. The search box writes here on every
            ' keystroke through its binding.
            If value <> myColumnSearchTerm Then
                myColumnSearchTerm = value
                UpdateRows()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Handlers are attached before DataSource is assigned, because that assignment raises
    ''' DataSourceChanged, and that event is what builds the columns. RowsAdded is hooked so rows
    ''' created by binding get styled.
    ''' </summary>
    Public Sub New(aList As List(Of ScoreboardColumnOptions), anArrayOfCarNumbers As String())

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DialogResult = DialogResult.OK
        myArrayOfCarNumbers = anArrayOfCarNumbers

        myListOfScoreboardOptions.AddRange(aList)
        AddHandler DataGridViewX1.DataSourceChanged, Sub() AddColumns()
        AddHandler DataGridViewX1.CellValueChanged, AddressOf HandleCellValueChanged
        AddHandler DataGridViewX1.RowsAdded, AddressOf HandleRowsAdded
        AddHandler DataGridViewX1.SelectionChanged, AddressOf HandleSelectionChanged
        AddHandler DataGridViewX1.CellContentClick, AddressOf HandleCellContentClicked

        DataGridViewX1.AllowUserToResizeRows = False
        ' Automatic column generation is off, so the only columns are the ones AddColumns creates.
        DataGridViewX1.AutoGenerateColumns = False
        ' Raises DataSourceChanged, which runs AddColumns.
        DataGridViewX1.DataSource = myListOfScoreboardOptions
        DataGridViewX1.RowHeadersVisible = False
        ' The binding updates on property change, so toggling the checkbox writes the setting at
        ' once rather than when focus leaves.
        chb_EnableSmartColumnNames.DataBindings.Add(New Binding("Checked", Me, "EnableSmartColumnNameCompletion", False, DataSourceUpdateMode.OnPropertyChanged))
        ' The same update mode makes the filter follow each keystroke through the ColumnSearchTerm
        ' setter.
        tb_SearchColumns.DataBindings.Add("Text", Me, "ColumnSearchTerm", False, DataSourceUpdateMode.OnPropertyChanged)
        cmb_ReferenceList.DataSource = anArrayOfCarNumbers
    End Sub

    ''' <summary>
    ''' Handles a mouse click on a DataGridViewXCell element.
    ''' </summary>
    ''' <param name="sender">The Object that sents the click command.</param>
    ''' <param name="e">The DataGridViewCellEventArgs that display the location the user clicked.</param>
    Private Sub HandleCellContentClicked(sender As Object, e As DataGridViewCellEventArgs)
        ' Button columns are told apart by Name, and e.RowIndex is used directly as the index into
        ' the option list.
        If TypeOf DataGridViewX1.CurrentCell Is DevComponents.DotNetBar.Controls.DataGridViewButtonXCell Then
            'Since all the types have buttonX implemented, this will have the full functionality we need
            Dim btnCell = TryCast(DataGridViewX1.Columns(e.ColumnIndex), DevComponents.DotNetBar.Controls.DataGridViewButtonXColumn)

            If btnCell IsNot Nothing Then
                Select Case btnCell.Name
                    ' if the increase column is clicked, the order value of the column is reduced by one which moves it up in the list
                    Case "IncreaseColumnOrder"
                        ' Up lowers ColumnOrder but never below zero. RefreshColumnOrderValues
                        ' then renumbers the other scoreboard options around the new value. The
                        ' sort moves the rows to match, and UpdateRows restyles and refilters rows
                        ' that now hold different items.
                        If myListOfScoreboardOptions(e.RowIndex).ColumnOrder > 0 Then
                            myListOfScoreboardOptions(e.RowIndex).ColumnOrder -= 1
                            RefreshColumnOrderValues(myListOfScoreboardOptions(e.RowIndex).ColumnOrder, e.RowIndex)
                            myListOfScoreboardOptions.Sort(New ColumnOptionComparer)
                            UpdateRows()
                            DataGridViewX1.Refresh()
                        End If
                    ' if the decrease column is clicked, the order value of the column is increased by one which moves it down in the list
                    Case "DecreaseColumnOrder"
                        ' Down is capped at the order column's MaxValue, which AddColumns sets to
                        ' the number of scoreboard options minus one.
                        If myListOfScoreboardOptions(e.RowIndex).ColumnOrder < CType(DataGridViewX1.Columns("ColumnOrder"), DevComponents.DotNetBar.Controls.DataGridViewIntegerInputColumn).MaxValue Then
                            myListOfScoreboardOptions(e.RowIndex).ColumnOrder += 1
                            RefreshColumnOrderValues(myListOfScoreboardOptions(e.RowIndex).ColumnOrder, e.RowIndex)
                            myListOfScoreboardOptions.Sort(New ColumnOptionComparer)
                            UpdateRows()
                            DataGridViewX1.Refresh()
                        End If
                End Select
            End If
        End If
    End Sub
    Private Sub PrintList()
        For Each item In myListOfScoreboardOptions

        Next
    End Sub

    ''' <summary>
    ''' Handles the selectionChanged event to make sure the user isn't able to highlite cells they are not supposed to.
    ''' </summary>
    ''' <param name="sender">The Object that raised the event.</param>
    ''' <param name="e">The EventArgs of the selection change.</param>
    Private Sub HandleSelectionChanged(sender As Object, e As EventArgs)
        ' Only the first selected cell is checked. If it is read-only, the whole selection is
        ' cleared, so greyed cells cannot stay highlighted.
        If DataGridViewX1.SelectedCells.Count > 0 Then
            If DataGridViewX1.SelectedCells.Item(0).ReadOnly Then
                DataGridViewX1.ClearSelection()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Restyles every row from its option, then applies the search filter. It has to run after
    ''' anything that reorders the list, because the styles are stored on grid cells while the data
    ''' shown in them moves.
    ''' </summary>
    Private Sub UpdateRows()

        For i = 0 To DataGridViewX1.RowCount - 1
            ' For options outside the scoreboard, every cell is shaded. The order cell is also
            ' made read-only, and its text is painted in its own background color, so the number
            ' stays hidden even when the cell is selected.
            If myListOfScoreboardOptions(i).IsColumnInScoreboard = False Then
                For Each cell As DataGridViewCell In DataGridViewX1.Rows(i).Cells
                    If cell.OwningColumn.Name = "ColumnOrder" Then
                        EnableCell(cell, False, False)
                        cell.Style.ForeColor = cell.Style.BackColor
                        cell.Style.SelectionForeColor = cell.Style.SelectionBackColor
                    Else
                        ShadeCell(cell, True)
                    End If

                Next
            End If
            ' The delta cells are then reset in every row. They are editable only when the option
            ' is delta-able, and shaded when it is outside the scoreboard. This overrides the
            ' blanket shading applied just above.
            Dim isDeltaAble = myListOfScoreboardOptions(i).IsDeltaAble
            If DataGridViewX1.Columns.Contains("IsInDelta") Then

                EnableCell(DataGridViewX1.Rows(i).Cells("IsInDelta"), isDeltaAble, Not myListOfScoreboardOptions(i).IsColumnInScoreboard)

            End If
            If DataGridViewX1.Columns.Contains("DeltaReference") Then

                EnableCell(DataGridViewX1.Rows(i).Cells("DeltaReference"), isDeltaAble, Not myListOfScoreboardOptions(i).IsColumnInScoreboard)

            End If

        Next
        DataGridViewX1.ClearSelection()

        ' Binding is suspended while rows are hidden, because the grid refuses to hide the row at
        ' the currency manager's current position while binding is active.
        Dim currencyManager1 As CurrencyManager = CType(Me.DataGridViewX1.BindingContext(Me.DataGridViewX1.DataSource), CurrencyManager)
        ' Temporarily turn off the binding.
        currencyManager1.SuspendBinding()


        For Each row As DataGridViewRow In DataGridViewX1.Rows
            Dim boundItem = CType(row.DataBoundItem, ScoreboardColumnOptions)
            ' add all the conditions that you need to the IF STATEMENT below (if you add additional fields)
            If boundItem.ColumnName.ToLower.Contains(myColumnSearchTerm.ToLower) OrElse boundItem.ColumnDisplayName.ToLower.Contains(myColumnSearchTerm.ToLower) OrElse boundItem.AdditionalInformation.ToLower.Contains(myColumnSearchTerm.ToLower) Then
                row.Visible = True
            Else
                row.Visible = False
            End If
        Next row
        ' Turn the binding back on.
        currencyManager1.ResumeBinding()
    End Sub

    ''' <summary>
    ''' Handles the event of rows being added to the datagrid view for those object that is unable to have values assigned.
    ''' </summary>
    ''' <param name="sender">The Object that raised the event.</param>
    ''' <param name="e">The DataGridViewRowsAddedEventArgs that give the index and count of the added rows.</param>
    Private Sub HandleRowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs)
        ' Styles only the newly added range, with the same rules as UpdateRows. For example,
        ' RowIndex 3 with RowCount 2 covers rows 3 and 4. The search filter is not applied here.
        For selectedRow = e.RowIndex To ((e.RowCount - 1) + e.RowIndex)
            If myListOfScoreboardOptions(selectedRow).IsColumnInScoreboard = False Then
                For Each cell As DataGridViewCell In DataGridViewX1.Rows(selectedRow).Cells
                    If cell.OwningColumn.Name = "ColumnOrder" Then
                        EnableCell(cell, False, False)
                        cell.Style.ForeColor = cell.Style.BackColor
                        cell.Style.SelectionForeColor = cell.Style.SelectionBackColor
                    Else
                        ShadeCell(cell, True)
                    End If

                Next
            End If
            Dim isDeltaAble = myListOfScoreboardOptions(selectedRow).IsDeltaAble
            If DataGridViewX1.Columns.Contains("IsInDelta") Then

                EnableCell(DataGridViewX1.Rows(selectedRow).Cells("IsInDelta"), isDeltaAble, Not myListOfScoreboardOptions(selectedRow).IsColumnInScoreboard)

            End If
            If DataGridViewX1.Columns.Contains("DeltaReference") Then

                EnableCell(DataGridViewX1.Rows(selectedRow).Cells("DeltaReference"), isDeltaAble, Not myListOfScoreboardOptions(selectedRow).IsColumnInScoreboard)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the caption drawn inside the Column Visible check box from the check state read off the
    ''' column passed as sender. The caption is red Hidden when unchecked, green Visible when
    ''' checked, and grey dashes otherwise.
    ''' </summary>
    Private Sub ColumnVisible_BeforeCellPaint(sender As Object, e As DevComponents.DotNetBar.Controls.BeforeCellPaintEventArgs)
        Dim circleCheckBox = TryCast(sender, DevComponents.DotNetBar.Controls.DataGridViewCheckBoxXColumn)

        If circleCheckBox IsNot Nothing Then
            Select Case circleCheckBox.CheckState
                Case CheckState.Unchecked
                    circleCheckBox.Text = "Hidden"
                    circleCheckBox.TextColor = Color.Red
                Case CheckState.Checked
                    circleCheckBox.Text = "Visible"
                    circleCheckBox.TextColor = Color.Green
                Case Else
                    circleCheckBox.Text = "----"
                    circleCheckBox.TextColor = Color.DarkGray
            End Select
        End If
    End Sub


    Private Sub DeltaEnabled_BeforeCellPaint(sender As Object, e As DevComponents.DotNetBar.Controls.BeforeCellPaintEventArgs)
        Dim circleCheckBox = TryCast(sender, DevComponents.DotNetBar.Controls.DataGridViewCheckBoxXColumn)

        If circleCheckBox IsNot Nothing Then
            ' Captions are set only for editable cells. Read-only delta cells keep whatever Text
            ' and TextColor the column already holds.
            If Not DataGridViewX1.Rows(e.RowIndex).Cells(e.ColumnIndex).ReadOnly Then
                Select Case circleCheckBox.CheckState
                    Case CheckState.Unchecked
                        circleCheckBox.Text = "Disabled"
                        circleCheckBox.TextColor = Color.Red
                    Case CheckState.Checked
                        circleCheckBox.Text = "Enabled"
                        circleCheckBox.TextColor = Color.Green
                    Case Else
                        circleCheckBox.Text = "----"
                        circleCheckBox.TextColor = Color.DarkGray
                End Select
            End If

        End If

    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        ' Sets the result that the caller reads after the dialog closes.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Works in two modes. With two or more Column Visible cells selected, the selected rows are
    ''' all set to the opposite of the top-most selected row's visibility. Otherwise every option is
    ''' set to the opposite of the first option's visibility.
    ''' </summary>
    Private Sub btn_CheckUncheckAll_Click(sender As Object, e As EventArgs) Handles btn_CheckUncheckAll.Click


        Dim isMultipleSelects As Boolean = False
        Dim foundOne As Boolean = False

        ' Counting stops at the second Column Visible cell, which is enough to choose the
        ' multi-select mode.
        For Each cell As DataGridViewCell In DataGridViewX1.SelectedCells
            If DataGridViewX1.Columns(cell.ColumnIndex).Name = "ColumnVisible" Then
                If foundOne Then
                    isMultipleSelects = True
                    Exit For
                Else
                    foundOne = True
                End If

            End If
        Next
        If myListOfScoreboardOptions.Count > 0 Then

            If isMultipleSelects Then
                ' Find the top-most selected cell

                Dim listOfSelectedRows As New List(Of Integer)
                ' The top-most cell is searched across all selected cells, not only Column Visible
                ' ones, and each selected cell's row is then set. A row hit by several cells just
                ' gets the same value again. Example: rows 2, 5 and 7 selected, with row 2
                ' visible, leaves all three hidden.
                Dim topMostCell As DataGridViewCell = DataGridViewX1.SelectedCells(0)
                For Each cell As DataGridViewCell In DataGridViewX1.SelectedCells
                    If cell.RowIndex < topMostCell.RowIndex Then
                        topMostCell = cell
                    End If
                Next
                Dim isTopMostCheckBoxIsChecked = CType(DataGridViewX1.Rows(topMostCell.RowIndex).DataBoundItem, ScoreboardColumnOptions).ColumnVisible
                For Each cell As DataGridViewCell In DataGridViewX1.SelectedCells
                    CType(DataGridViewX1.Rows(cell.RowIndex).DataBoundItem, ScoreboardColumnOptions).ColumnVisible = Not isTopMostCheckBoxIsChecked
                Next
            Else
                ' toggle all columns based on the first one
                If myListOfScoreboardOptions(0).ColumnVisible Then
                    For Each item In myListOfScoreboardOptions
                        item.ColumnVisible = False
                    Next
                Else
                    For Each item In myListOfScoreboardOptions
                        item.ColumnVisible = True
                    Next
                End If
            End If
            ' Repaints the grid, since the option objects were changed directly rather than
            ' through the cells.
            DataGridViewX1.Refresh()

        End If
    End Sub

    ''' <summary>
    ''' The first delta-able option decides the action. If it is in the delta, every delta-able
    ''' option is taken out; otherwise every one is put in. Options that are not delta-able are
    ''' never touched, and if none is delta-able nothing happens.
    ''' </summary>
    Private Sub btn_AllDelta_Click(sender As Object, e As EventArgs) Handles btn_AllDelta.Click
        If myListOfScoreboardOptions.Count > 0 Then


            For i = 0 To myListOfScoreboardOptions.Count - 1
                If myListOfScoreboardOptions(i).IsDeltaAble Then
                    If myListOfScoreboardOptions(i).IsInDelta Then
                        For Each item In myListOfScoreboardOptions
                            If item.IsDeltaAble Then
                                item.IsInDelta = False
                            End If
                        Next
                    Else
                        For Each item In myListOfScoreboardOptions
                            If item.IsDeltaAble Then
                                item.IsInDelta = True
                            End If
                        Next
                    End If
                    DataGridViewX1.Refresh()
                    Exit For
                End If
            Next
        End If

    End Sub
    Private Sub btn_AllReference_Click(sender As Object, e As EventArgs) Handles btn_AllReference.Click
        ' An empty combo text is rejected with a message instead of clearing the references.
        If cmb_ReferenceList.Text = "" Then
            MessageBox.Show("Please enter a reference value.")
            Exit Sub
        End If
        ' Whatever text the combo holds, picked or typed, is copied to every delta-able option.
        For Each item In myListOfScoreboardOptions
            If item.IsDeltaAble Then
                item.DeltaReference = cmb_ReferenceList.Text
            End If
        Next
        DataGridViewX1.Refresh()

    End Sub

    Private Sub btn_SortList_Click(sender As Object, e As EventArgs) Handles btn_SortList.Click
        ' Sorts with ColumnOptionComparer, then runs UpdateRows so the styles and the filter
        ' follow the new row order.
        myListOfScoreboardOptions.Sort(New ColumnOptionComparer)
        UpdateRows()
        DataGridViewX1.Refresh()
    End Sub


    ''' <summary>
    ''' Builds all grid columns by hand when the data source is assigned. It adds columns without
    ''' removing any, so it expects to run once. The Names set here are what the other handlers use
    ''' to look columns up.
    ''' </summary>
    Private Sub AddColumns()
        Dim columnOriginalNameColumn As New DevComponents.DotNetBar.Controls.DataGridViewLabelXColumn With {
            .DataPropertyName = "ColumnOriginalDisplayName",
            .Name = "ColumnOriginalDisplayName",
            .HeaderText = "Column Original Name",
            .Width = 162
        }

        ' Named ColumnName but bound to ColumnDisplayName. HandleCellValueChanged finds this
        ' column by that name.
        Dim aliasColumn As New DevComponents.DotNetBar.Controls.DataGridViewMaskedTextBoxAdvColumn With {
            .DataPropertyName = "ColumnDisplayName",
            .Name = "ColumnName",
            .HeaderText = "Column Name",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        }
        ' No Name is set, so this column cannot be found by name.
        Dim additionalInfoColumn As New DevComponents.DotNetBar.Controls.DataGridViewLabelXColumn With {
            .DataPropertyName = "AdditionalInformation",
            .HeaderText = "Additional Info"
        }
        additionalInfoColumn.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        additionalInfoColumn.Width = 116

        ' this will be the column up or down in order to change the order of the buttons.
        Dim increaseColumnOrderColumn As New DevComponents.DotNetBar.Controls.DataGridViewButtonXColumn With {.Text = "Up", .HeaderText = "", .UseColumnTextForButtonValue = True, .Width = 22, .Name = "IncreaseColumnOrder"}
        ' The Up and Dn buttons show the column text in every row and are told apart by Name in
        ' HandleCellContentClicked.
        Dim decreaseColumnOrderColumn As New DevComponents.DotNetBar.Controls.DataGridViewButtonXColumn With {.Text = "Dn", .HeaderText = "", .UseColumnTextForButtonValue = True, .Width = 22, .Name = "DecreaseColumnOrder"}

        ' Add a button Column, a text column(Masked Text box) a label column, and a checkbox column.
        Dim columnVisibleColumn As New DevComponents.DotNetBar.Controls.DataGridViewCheckBoxXColumn With {.DataPropertyName = "ColumnVisible", .Name = "ColumnVisible", .HeaderText = "Column Visible"}
        columnVisibleColumn.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        columnVisibleColumn.Width = 62

        AddHandler columnVisibleColumn.BeforeCellPaint, AddressOf ColumnVisible_BeforeCellPaint

        Dim columnOrderColumn As New DevComponents.DotNetBar.Controls.DataGridViewIntegerInputColumn()
        columnOrderColumn.DataPropertyName = "ColumnOrder"
        columnOrderColumn.Name = "ColumnOrder"
        columnOrderColumn.HeaderText = "Column Order"
        columnOrderColumn.ShowUpDown = True
        columnOrderColumn.Increment = 1
        columnOrderColumn.MinValue = 0

        ' MaxValue counts only scoreboard options. Example: 10 options with 3 outside the
        ' scoreboard gives 10 - 1 - 3 = 6, so orders run from 0 to 6 for the 7 scoreboard columns.
        Dim counter As Integer = 0
        For Each item In myListOfScoreboardOptions
            If item.IsColumnInScoreboard = False Then
                counter += 1
            End If
        Next
        columnOrderColumn.MaxValue = myListOfScoreboardOptions.Count - 1 - counter
        columnOrderColumn.Width = 60
        columnOrderColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        columnOrderColumn.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        Dim isInDeltaColumn As New DevComponents.DotNetBar.Controls.DataGridViewCheckBoxXColumn With {.Name = "IsInDelta", .DataPropertyName = "IsInDelta", .HeaderText = "Delta Enabled"}
        isInDeltaColumn.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        isInDeltaColumn.Width = 68
        AddHandler isInDeltaColumn.BeforeCellPaint, AddressOf DeltaEnabled_BeforeCellPaint
        Dim deltaReferenceColumn As New DevComponents.DotNetBar.Controls.DataGridViewComboBoxExColumn
        deltaReferenceColumn.Name = "DeltaReference"
        ' Each row's reference drop-down offers the same car numbers as the bulk combo box.
        deltaReferenceColumn.DataSource = myArrayOfCarNumbers
        deltaReferenceColumn.DataPropertyName = "DeltaReference"
        deltaReferenceColumn.HeaderText = "Delta Reference"
        deltaReferenceColumn.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        deltaReferenceColumn.Width = 60
        deltaReferenceColumn.DisplayControlForCurrentCellOnly = False

        ' The order of these Add calls fixes the left-to-right layout of the grid.
        DataGridViewX1.Columns.Add(increaseColumnOrderColumn)
        DataGridViewX1.Columns.Add(decreaseColumnOrderColumn)
        DataGridViewX1.Columns.Add(aliasColumn)
        DataGridViewX1.Columns.Add(additionalInfoColumn)
        DataGridViewX1.Columns.Add(columnOriginalNameColumn)
        DataGridViewX1.Columns.Add(columnVisibleColumn)
        DataGridViewX1.Columns.Add(columnOrderColumn)
        DataGridViewX1.Columns.Add(isInDeltaColumn)
        DataGridViewX1.Columns.Add(deltaReferenceColumn)
    End Sub

    ''' <summary>
    ''' Reacts to two columns. A display-name edit may spread to the option's whole group, and an
    ''' order edit renumbers the other options.
    ''' </summary>
    Private Sub HandleCellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        If e.ColumnIndex = DataGridViewX1.Columns("ColumnName").Index Then
            If EnableSmartColumnNameCompletion Then

                ' Options with GroupID -1 are skipped, and the copy happens only when the new text
                ' contains a backslash. Example: typing "Sector\Time" for an option in group 4
                ' sets that display name on every option whose GroupID is 4.
                Dim groupNumber = myListOfScoreboardOptions(e.RowIndex).GroupID
                If groupNumber <> -1 Then
                    Dim toSet = TryCast(DataGridViewX1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, String)
                    If toSet IsNot Nothing AndAlso toSet.Contains("\") Then
                        For Each item In myListOfScoreboardOptions
                            If item.GroupID = groupNumber Then
                                item.ColumnDisplayName = toSet
                            End If
                        Next
                        DataGridViewX1.Refresh()
                    End If
                End If
            End If
        ElseIf e.ColumnIndex = DataGridViewX1.Columns("ColumnOrder").Index Then
            ' Unlike the Up and Dn buttons, a typed order is not followed by a sort. The rows keep
            ' their positions and only the numbers change.
            Dim value = CType(DataGridViewX1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, Integer)
            RefreshColumnOrderValues(value, e.RowIndex)
            UpdateRows()
            DataGridViewX1.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Gives the option at anIndex the slot aValue and hands the other slots to the remaining
    ''' scoreboard options, in the order of their current ColumnOrder. The slots are the list
    ''' positions of scoreboard options, so they equal 0 to n-1 only when those options come first
    ''' in the list. Example: A, B, C, D at orders 0 to 3; Up on D makes it 2. The call (2, 3) gives
    ''' A 0 and B 1, skips 2, and gives C 3.
    ''' </summary>
    Private Sub RefreshColumnOrderValues(aValue As Integer, anIndex As Integer)

        ' this is to keep track of the column order index values
        Dim reOrderedList As New List(Of Integer)

        ' reOrderedList records the list indexes already given a new order, so each option is
        ' picked at most once.
        For i = 0 To myListOfScoreboardOptions.Count - 1
            If myListOfScoreboardOptions(i).IsColumnInScoreboard Then
                Dim smallest = Integer.MaxValue
                Dim smallestIndx = 0
                If i <> aValue Then
                    For indx = 0 To myListOfScoreboardOptions.Count - 1
                        If myListOfScoreboardOptions(indx).IsColumnInScoreboard Then
                            If indx <> anIndex Then
                                ' Strict less-than means ties go to the option earlier in the
                                ' list. The option at anIndex is never picked, so it keeps the
                                ' value set by the caller.
                                If reOrderedList.Contains(indx) = False And myListOfScoreboardOptions(indx).ColumnOrder < smallest Then
                                    smallest = myListOfScoreboardOptions(indx).ColumnOrder
                                    smallestIndx = indx
                                End If


                            End If
                        End If
                    Next
                    reOrderedList.Add(smallestIndx)
                    myListOfScoreboardOptions(smallestIndx).ColumnOrder = i
                End If

            End If
        Next
        DataGridViewX1.Refresh()
    End Sub

    ''' <summary>
    ''' Read-only cells get a grey background and black text. Editable cells are shaded or restored
    ''' through ShadeCell.
    ''' </summary>
    Private Sub EnableCell(aCell As DataGridViewCell, enabled As Boolean, shaded As Boolean)
        aCell.ReadOnly = Not enabled

        If enabled Then
            ShadeCell(aCell, shaded)
        Else
            aCell.Style.BackColor = Color.Gray
            aCell.Style.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Unshading only restores the column's default background; the foreground color is left as it
    ''' was.
    ''' </summary>
    Private Sub ShadeCell(aCell As DataGridViewCell, shaded As Boolean)
        If shaded Then
            aCell.Style.BackColor = Color.LightGray
            aCell.Style.ForeColor = Color.Black
        Else
            aCell.Style.BackColor = aCell.OwningColumn.DefaultCellStyle.BackColor
        End If
    End Sub


End Class
