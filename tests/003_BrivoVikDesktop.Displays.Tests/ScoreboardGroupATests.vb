Imports BrivoVik.Desktop
Imports BrivoVik.WinFormsControls.Scoreboards
Imports Xunit

''' <summary>
''' The laps scoreboard's lap rows, as its grid sees them: only through INotifyColumnChanged.
''' </summary>
Public Class ScoreboardGroupATests

    <Fact>
    Public Sub LapRow_TellsTheGridOfAChangedColumnOnlyWhenTheValueDiffers()
        Dim lRow As New CarScoreboardDataContainer(Guid.NewGuid(), 3)
        Dim lGridView As INotifyColumnChanged = lRow
        Dim lChanged As New List(Of String)
        AddHandler lGridView.NotifyColumnChangedEvent, Sub(aName) lChanged.Add(aName)

        lRow.LapNumber = 3
        lRow.LapNumber = 4
        lRow.LapNumber = 4

        Assert.Equal(New String() {"LapNumber"}, lChanged.ToArray())
    End Sub

End Class
