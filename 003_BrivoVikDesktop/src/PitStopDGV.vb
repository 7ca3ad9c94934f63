' A pit-stop scoreboard grid that keeps the base scoreboard grid's behaviour and changes only how
' newly added rows get their height. Each added row is matched by index to its item in the bound
' list, then by item ID to a per-item row record; a stored height of -1 means the template height,
' and any other value is used as given.
Imports System.Windows.Forms
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Options
Imports BrivoVik.WinFormsControls.Scoreboards

Public Class PitStopDGV
    Inherits ScoreboardDGVInternal(Of MainPitStopScoreboardDataContainer)

    Sub New(aList As AdvBindingList(Of MainPitStopScoreboardDataContainer), aDefaultNameForSectorListColumn As String, aUICarManager As BrivoVik.WinFormsControls.ElementConfiguration.BasicUICarManager, aTimerRefreshRequired As Boolean, aShowRowNumbers As Boolean, aSmartColumnUpdatingEnabled As Boolean)
        MyBase.New(aList, aDefaultNameForSectorListColumn, aUICarManager, aTimerRefreshRequired, aShowRowNumbers, aSmartColumnUpdatingEnabled)
    End Sub


    Protected Overrides Sub HandleRowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs)
        For i = 0 To e.RowCount - 1
            ' Rows whose index reaches past the bound list, such as a trailing placeholder row,
            ' have no item and keep their height.
            If e.RowIndex + i < myList.Count Then
                Dim aRow = Me.Rows(e.RowIndex + i)
                Dim aPitMessage = myList(e.RowIndex + i)
                If myListOfRows.ContainsKey(aPitMessage.ItemID) Then
                    If myListOfRows(aPitMessage.ItemID).RowHeight = -1 Then
                        ' Height is assigned only when it differs, which avoids a needless
                        ' relayout for each added row.
                        If aRow.Height <> Me.RowTemplate.Height Then
                            aRow.Height = Me.RowTemplate.Height
                        End If
                    Else
                        If aRow.Height <> myListOfRows(aPitMessage.ItemID).RowHeight Then
                            aRow.Height = myListOfRows(aPitMessage.ItemID).RowHeight
                        End If
                    End If
                End If
            End If
        Next
    End Sub
End Class
