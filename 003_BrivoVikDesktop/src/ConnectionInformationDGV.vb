' Shows a bound list of string key/value pairs in a two-column grid, with a fixed-width read-only
' key column, and raises ListUpdated only when the list's contents really change. SetDataSource
' binds the list and subscribes to its ListChanged event. Each add, move or item change is
' compared against a private snapshot, and only a real difference replaces the snapshot and fires
' the event.
Imports DevComponents.DotNetBar.Controls
Imports BrivoVik.WinFormsControls

Imports System.ComponentModel
Imports System.Windows.Forms

Public Class ConnectionInformationDGV
    Inherits DataGridViewX

#Disable Warning CA2211 ' Non-constant fields should not be visible
    Public Event ListUpdated As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Snapshot of the pairs as of the last raised ListUpdated. It starts empty, so the first added
    ''' item counts as a change.
    ''' </summary>
    Private myLastArray() As KeyValuePair(Of String) = {}

#Enable Warning CA2211 ' Non-constant fields should not be visible

    Public Sub New()
        Me.InitializeComponent()
        Me.BackgroundColor = Color.White
        Me.RowHeadersVisible = False
        Me.ColumnHeadersVisible = False
        Me.AllowUserToAddRows = False
        Me.AllowUserToDeleteRows = False
        Me.AllowUserToResizeColumns = False
        Me.HorizontalScrollBar.Visible = False
        AddHandler Me.ColumnAdded, AddressOf HandleCOlumnsAdded
    End Sub

    Public Sub SetDataSource(aList As BindingList(Of KeyValuePair(Of String)))
        Dim mySource As New BindingSource
        mySource.DataSource = aList
        Me.DataSource = mySource
        aList.AllowNew = True
        aList.AllowRemove = True
        AddHandler aList.ListChanged, AddressOf HandleListChanged
    End Sub

    Private Sub HandleCOlumnsAdded(sender As Object, e As DataGridViewColumnEventArgs)
        If e.Column.Index = 0 Then
            e.Column.ReadOnly = True
            e.Column.Width = 80
        ElseIf e.Column.Index = 1 Then
            ' The second column fills the rest of the grid: with Width 300 it gets 300 - 80 - 4 =
            ' 216.
            e.Column.Width = Me.Width - 80 - 4
        End If
    End Sub

    Private Sub HandleListChanged(sender As Object, e As ListChangedEventArgs)
        If e.ListChangedType = ListChangedType.ItemAdded OrElse e.ListChangedType = ListChangedType.ItemMoved OrElse e.ListChangedType = ListChangedType.ItemChanged Then
            If IsArrayDifferent(CType(sender, BindingList(Of KeyValuePair(Of String)))) Then
                ' Builds new pair objects instead of keeping references, so later edits to the
                ' bound items cannot alter the snapshot.
                myLastArray = CType(sender, BindingList(Of KeyValuePair(Of String))).Select(Function(x) New KeyValuePair(Of String)() With {.Key = x.Key, .Value = x.Value}).ToArray
                RaiseEvent ListUpdated(Me, New EventArgs)
            End If
        End If
    End Sub

    Private Function IsArrayDifferent(aList As BindingList(Of KeyValuePair(Of String))) As Boolean
        ' With equal counts and every old pair still found by key and value, nothing changed, so a
        ' move alone raises no event.
        If aList.Count <> myLastArray.Count Then
            Return True
        End If
        For Each anItem In myLastArray
            If aList.FirstOrDefault(Function(x) x.Value = anItem.Value And x.Key = anItem.Key) Is Nothing Then
                Return True
            End If
        Next

        Return False
    End Function

End Class
