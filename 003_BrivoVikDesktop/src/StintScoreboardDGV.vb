''' <summary>
''' Stint scoreboard grid that leaves the internal base unchanged and overrides only cell colours.
''' The column named "StintTyres" gets tyre colours computed from the row's StintTyres value, the
''' row index and the base's black background setting; every other column defers to the base.
''' </summary>
Public Class StintScoreboardDGV
    Inherits ScoreboardDGVInternal(Of StintScoreboardDataContainer)

    Public Sub New(aList As WinFormsControls.Scoreboards.AdvBindingList(Of StintScoreboardDataContainer), aDefaultNameForSectorListColumn As String, aUICarManager As WinFormsControls.ElementConfiguration.BasicUICarManager, aTimerRefreshRequired As Boolean, aShowRowNumbers As Boolean, aSmartColumnUpdatingEnabled As Boolean)
        MyBase.New(aList, aDefaultNameForSectorListColumn, aUICarManager, aTimerRefreshRequired, aShowRowNumbers, aSmartColumnUpdatingEnabled)
    End Sub

    Protected Overrides Function GetCellFormatColours(sender As Object, e As DataGridViewCellFormattingEventArgs) As Color()
        ' Matched by column Name with case-sensitive equality, not by DataPropertyName.
        If Columns(e.ColumnIndex).Name.Equals("StintTyres") Then
            Return BasicScoreboardDGV.GetTyreCellColours(myList(e.RowIndex).StintTyres, e.RowIndex, MyBase.BlackBackground)
        Else
            Return MyBase.GetCellFormatColours(sender, e)
        End If
    End Function

End Class
