Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The X-best lap average the race model works out for each driver, as it reaches the driver
''' scoreboard through DataDistribution.
''' </summary>
Public Class XBestAverageTests
    Implements IDisposable

    Private ReadOnly myForm As New Form()
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=False)

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopAndClose(myForm)
    End Sub

    <Fact>
    Public Sub TheDriverScoreboardShowsEachDriversXBestLapAverageFromTheFeed()
        Dim lScoreboard As New DriverScoreboard()
        lScoreboard.Dock = DockStyle.Fill
        ' The scoreboard is registered together with its filter object.
        myDataDistribution.ShowRegistered(myForm, lScoreboard, lScoreboard.FilterObject)
        Dim lGrid As DataGridView = lScoreboard.Controls.OfType(Of DataGridView).Single()
        ' Reads the average from the grid's bound rows, so the value checked is the one the
        ' scoreboard shows; a driver without a row gives 0, which keeps the wait below polling.
        Dim lAverage = Function(aDriverID As String) lGrid.Rows.Cast(Of DataGridViewRow).Select(Function(x) DirectCast(x.DataBoundItem, FullDriverScoreboardDataContainer)).
                                                     Where(Function(x) x.DriverID = aDriverID).Select(Function(x) x.XBestLapsAverage.Value).FirstOrDefault()

        ' X set to 3 as the options do it; Alpha drives three laps in car 1.
        myDataDistribution.UpdateXBestNumberOfLaps(3)
        ' Laps of 100, 95 and 96 are exactly three laps, so with X = 3 all of them count: (100 +
        ' 95 + 96) / 3 = 97.
        myDataDistribution.Feed(RaceSession(),
            New ClassInformationMessage("GT3", "GT3"),
            Competitor("1", "GT3", "Team A", "Porsche"),
            New DriverMessage("Anna", "Alpha", "1", True),
            New HeartbeatMessage(eTrackStatus.Green, -1, 3600, 1),
            Crossing("1", 100.0, 1, 100.0),
            Crossing("1", 95.0, 2, 195.0),
            Crossing("1", 96.0, 3, 291.0))

        ' The grid only shows the value once the feed has gone through and the UI has updated, so
        ' ticking continues until the average is within 0.001 of 97.
        myDataDistribution.TickUntil(Function() Math.Abs(lAverage("Alpha") - 97.0) < 0.001)

        Assert.Equal(97.0, lAverage("Alpha"), 3)
    End Sub

End Class
