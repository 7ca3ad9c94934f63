Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The lap analysis scoreboard as the program joins it: registered with DataDistribution and fed by
''' timing messages through the feed queue.
''' </summary>
Public Class LapAnalysisTests
    Implements IDisposable

    ''' <summary>
    ''' Hosts the registered scoreboard. xUnit makes a new instance of the class for each test, so
    ''' each test gets its own form and its own DataDistribution.
    ''' </summary>
    Private ReadOnly myForm As New Form()
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=False)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the UI timer and the scoreboard thread before the form is disposed, so neither of
        ' them runs on into the next test.
        myDataDistribution.StopAndClose(myForm)
    End Sub

    <Fact>
    Public Sub TheLapAnalysisScoreboardGivesEachCarOfTheFeedItsRow()
        Dim lScoreboard As New LapAnalysisScoreboard()
        ' The display and its filter, as the main window registers them.
        myDataDistribution.ShowRegistered(myForm, lScoreboard, lScoreboard.FilterObject)
        Dim lGrid As DataGridView = lScoreboard.Controls.OfType(Of DataGridView).Single()
        ' Built as a lambda so that each call reads the grid afresh while TickUntil waits. Only
        ' LapContainer rows count, and the IDs are sorted, so the check does not depend on the
        ' grid's row order.
        Dim lCarRows = Function() lGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(x) DirectCast(x.DataBoundItem, LapAnalysisScoreboardDataContainer)).
                                  Where(Function(x) x.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer).
                                  Select(Function(x) x.CarID).OrderBy(Function(x) x).ToArray()

        myDataDistribution.Feed(RaceSession(),
            New ClassInformationMessage("GT3", "GT3"),
            Competitor("1", "GT3", "Team A", "Porsche"),
            Competitor("2", "GT3", "Team B", "Audi"))

        ' TickUntil gives up after 20 seconds. If the rows never appear, the assert below fails
        ' rather than hanging.
        myDataDistribution.TickUntil(Function() lCarRows().Length = 2)

        Assert.Equal({"1", "2"}, lCarRows())
    End Sub

    <Fact>
    Public Sub EachCarNumberKeepsItsOwnBestTimeAsWritten()
        Dim lControl As New LapAnalysisScoreboardControl()
        ' "7" and "07" are equal as numbers, and "7A" adds a suffix. Each gets a different time,
        ' so if any two shared an entry, one best time would be overwritten.
        For Each lCar In {("7", 81.5), ("07", 82.5), ("7A", 83.5)}
            lControl.UpdateSector(lCar.Item1, lCar.Item2, "Best Lap", Nothing, eLapAnalysisScoreboardTimeMode.BestLap)
        Next

        ' The expected times follow the order of the writes: 81.5, 82.5 and 83.5 for "7", "07" and
        ' "7A".
        Assert.Equal({81.5, 82.5, 83.5}, {"7", "07", "7A"}.Select(Function(x) lControl.GetBestTime(eLapAnalysisScoreboardTimeMode.BestLap, x, "Best Lap", Nothing)))
    End Sub

End Class
