' Hosts a grid editor for a list of technical pit stops and persists that list as XML. The
' BindingList field is the grid's data source, so edits in dgv_TPS land in TechnicalPitStops,
' which other code reads. Three grid and load events all raise the one TechnicalPitStopsChanged
' notification: a validated row, removed rows, and the end of a load. The Delete key removes
' selected rows after confirmation, and SaveToXML and LoadFromXML share the same element layout.
Imports System.ComponentModel
Imports BrivoVik.Core.Definitions.DataContainers


Public Class TechnicalPitStopsEntryControl

    Public TechnicalPitStops As New BindingList(Of TechnicalPitStop)
    Public Event TechnicalPitStopsChanged As EventHandler(Of EventArgs)

    Public Sub New()
        InitializeComponent()
        ' Seeded with one entry so a new control shows a row; AllowNew False then keeps the grid
        ' from offering a blank row for adding more.
        TechnicalPitStops.Add(New TechnicalPitStop)
        Me.Dock = DockStyle.Fill
        Me.BackColor = Color.Transparent
        TechnicalPitStops.AllowNew = False
        dgv_TPS.DataSource = TechnicalPitStops
        AddHandler dgv_TPS.CellValidating, AddressOf HandleDGVCellValidating
        AddHandler dgv_TPS.RowValidated, AddressOf HandleRowValidated
        AddHandler dgv_TPS.RowsRemoved, AddressOf HandleRowRemoved
        AddHandler dgv_TPS.KeyDown, New KeyEventHandler(AddressOf HandleKeyDown)
    End Sub
    ''' <summary>
    ''' Only the Length column is checked. Text that does not parse as a Double is not rejected;
    ''' instead the editor text is replaced, so typing abc has its editor text set to 0.
    ''' </summary>
    Private Sub HandleDGVCellValidating(ByVal sender As Object, ByVal e As DataGridViewCellValidatingEventArgs)
        Dim aColumn = CType(sender, DataGridView).Columns(e.ColumnIndex)
        Select Case aColumn.DataPropertyName
            Case "Length"
                If StringValueIsValid(e.FormattedValue.ToString) = False Then
                    Dim aDGV As DataGridView = CType(sender, DataGridView)
                    If aDGV.EditingControl IsNot Nothing Then
                        aDGV.EditingControl.Text = "0"
                    End If
                End If
        End Select
    End Sub
    Protected Function StringValueIsValid(aValue As String) As Boolean
        Dim lValue As Double
        If Double.TryParse(aValue, lValue) = False Then
            Return False
        End If
        Return True
    End Function

    Private Sub HandleRowValidated(sender As Object, e As DataGridViewCellEventArgs)
        RaiseEvent TechnicalPitStopsChanged(Me, New EventArgs)
    End Sub
    Private Sub HandleRowRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs)
        RaiseEvent TechnicalPitStopsChanged(Me, New EventArgs)
    End Sub

    Private Sub HandleKeyDown(sender As Object, e As KeyEventArgs)
        Dim theDGV As DataGridView = CType(sender, DataGridView)
        ' Delete is ignored while a cell is being edited, so the key edits text instead of
        ' removing rows.
        If theDGV.IsCurrentCellInEditMode Then Return
        If e.KeyCode = Keys.Delete AndAlso theDGV.SelectedCells.Count > 0 Then
            If MessageBox.Show("Are you sure you want to delete the selected rows?",
                                        "Confirm delete",
                                         MessageBoxButtons.YesNoCancel,
                                         MessageBoxIcon.Question) = DialogResult.Yes Then
                ' Rows are gathered first, once each even if several of their cells are selected,
                ' so removals do not alter SelectedCells mid-loop.
                Dim rowsToDelete As New List(Of DataGridViewRow)
                For Each cell As DataGridViewCell In theDGV.SelectedCells
                    If Not rowsToDelete.Contains(cell.OwningRow) Then
                        rowsToDelete.Add(cell.OwningRow)
                    End If
                Next

                For Each row As DataGridViewRow In rowsToDelete
                    If Not row.IsNewRow Then
                        ' Index is read at removal time because each removal shifts later rows;
                        ' every removal raises RowsRemoved and so the change event.
                        theDGV.Rows.RemoveAt(row.Index)
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes one TechnicalPitStops element under anElem, with one TechnicalPitStop child per list
    ''' item in list order, each filled by the item's own SaveToXML.
    ''' </summary>
    Public Sub SaveToXML(ByVal anElem As System.Xml.XmlElement)
        Dim aPitStopsElement As System.Xml.XmlElement = anElem.OwnerDocument.CreateElement("TechnicalPitStops")
        anElem.AppendChild(aPitStopsElement)
        For Each aTechnicalPitStop As TechnicalPitStop In TechnicalPitStops
            Dim aTechnicalPitStopElement As System.Xml.XmlElement = anElem.OwnerDocument.CreateElement("TechnicalPitStop")
            aPitStopsElement.AppendChild(aTechnicalPitStopElement)
            aTechnicalPitStop.SaveToXML(aTechnicalPitStopElement)
        Next
    End Sub

    Public Sub LoadFromXML(ByVal anElem As System.Xml.XmlElement)
        ' Every child must be an element, since the loop variable is typed XmlElement. Without a
        ' TechnicalPitStops section the list is left as it was; with one, it is cleared and
        ' rebuilt from its TechnicalPitStop children. The change event fires once at the end
        ' either way.
        For Each aSection As System.Xml.XmlElement In anElem.ChildNodes
            Select Case aSection.Name
                Case "TechnicalPitStops"
                    TechnicalPitStops.Clear()
                    For Each aTechnicalPitStopElem As System.Xml.XmlElement In aSection.ChildNodes
                        Select Case aTechnicalPitStopElem.Name
                            Case "TechnicalPitStop"
                                Dim aTechnicalPitStop As New TechnicalPitStop
                                aTechnicalPitStop.LoadFromXML(aTechnicalPitStopElem)
                                TechnicalPitStops.Add(aTechnicalPitStop)
                        End Select
                    Next
            End Select
        Next
        RaiseEvent TechnicalPitStopsChanged(Me, New EventArgs)
    End Sub
End Class
