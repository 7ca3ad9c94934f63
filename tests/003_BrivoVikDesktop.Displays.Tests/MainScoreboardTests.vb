Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The main scoreboard as the program joins it: DataDistribution made as the main window makes
''' it (live UI updates), the display and its filter registered with it as the main window's
''' InitializeControl does, timing messages fed through the feed queue.
''' </summary>
Public Class MainScoreboardTests
    Implements IDisposable

    Private ReadOnly myForm As New Form()
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=True)

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopAndClose(myForm)
    End Sub

    ''' <summary>
    ''' The grid's rows from top to bottom.
    ''' </summary>
    Private Shared Function Rows(aScoreboard As UIScoreboard) As List(Of UIScoreboardDataContainer)
        Return aScoreboard.dgv_MainGridView.Rows.Cast(Of DataGridViewRow)().Select(Function(x) DirectCast(x.DataBoundItem, UIScoreboardDataContainer)).ToList()
    End Function

    ''' <summary>
    ''' Two laps of a three-car race through the feed queue: car 3 leads from the start, car 2
    ''' passes car 1 on lap 2.
    ''' </summary>
    Private Sub FeedTwoLaps()
        myDataDistribution.Feed(RaceSession(),
            New ClassInformationMessage("GT3", "GT3"),
            Competitor("1", "GT3", "Team A", "Porsche"),
            Competitor("2", "GT3", "Team B", "Audi"),
            Competitor("3", "GT3", "Team C", "BMW"),
            New HeartbeatMessage(eTrackStatus.Green, -1, 3600, 1),
            Crossing("3", 100.0, 1, 100.0),
            Crossing("1", 101.0, 1, 101.0),
            Crossing("2", 102.0, 1, 102.0),
            Crossing("3", 95.0, 2, 195.0),
            Crossing("2", 94.0, 2, 196.0),
            Crossing("1", 99.0, 2, 200.0))
    End Sub

    ''' <summary>
    ''' Runs the UI update tick, as the main window's timer does, until the condition holds. No
    ''' message loop runs here: under Mono a scoreboard grid's column rebuild on its first row fails
    ''' (its current cell outlives the removed columns), and its filter and sort timers would then
    ''' throw.
    ''' </summary>
    Private Sub TickUntil(aCondition As Func(Of Boolean))
        myDataDistribution.TickUntil(aCondition, aRunMessageLoop:=False)
    End Sub

    <Fact>
    Public Sub TheMainScoreboardShowsTheCarsInRaceOrderWithTheirGaps()
        Dim lScoreboard As New UIScoreboard()
        lScoreboard.Dock = DockStyle.Fill
        myDataDistribution.ShowRegistered(myForm, lScoreboard, lScoreboard.FilterObject, aShowForm:=False)

        FeedTwoLaps()

        TickUntil(Function() Rows(lScoreboard).Count = 3 AndAlso Rows(lScoreboard).All(Function(x) x.NumberOfLaps = 2) AndAlso Rows(lScoreboard).Any(Function(x) x.CarID = "1" AndAlso x.GapToLeader.Value = 5.0))

        ' Race order is the Position column the grid sorts on: car 3, car 2, car 1.
        Dim lRows = Rows(lScoreboard).ToDictionary(Function(x) x.CarID)
        Assert.Equal({1.0, 2.0, 3.0}, {lRows("3").Position.Value, lRows("2").Position.Value, lRows("1").Position.Value})
        ' Gaps to the leader at the line on lap 2: 196 - 195 and 200 - 195; interval 200 - 196.
        Assert.Equal(1.0, lRows("2").GapToLeader.Value, 3)
        Assert.Equal(5.0, lRows("1").GapToLeader.Value, 3)
        Assert.Equal(4.0, lRows("1").Interval.Value, 3)
    End Sub

    ''' <summary>
    ''' The headers come from Data\DefaultColumnNames.txt beside the program; the rows' internal
    ''' identity and colour are no columns.
    ''' </summary>
    <Fact>
    Public Sub TheMainScoreboardsHeadersComeFromTheDefaultColumnNames()
        Dim lScoreboard As New UIScoreboard()
        myDataDistribution.ShowRegistered(myForm, lScoreboard, lScoreboard.FilterObject, aShowForm:=False)
        FeedTwoLaps()
        TickUntil(Function() Rows(lScoreboard).Count = 3)

        Dim lColumns = lScoreboard.dgv_MainGridView.Columns
        Assert.Equal({"Pos", "No.", "Best Lap"}, {lColumns("Position").HeaderText, lColumns("CarNumber").HeaderText, lColumns("BestLapTime").HeaderText})
        Assert.DoesNotContain(lColumns.Cast(Of DataGridViewColumn)(), Function(x) {"ItemID", "SecondarySortID", "RowColour"}.Contains(x.Name))
    End Sub

    ''' <summary>
    ''' Set All Cars Pit In for one car, as its dialog hands it on: that car's status message makes
    ''' its row "Pit In"; the others stay "Running".
    ''' </summary>
    <Fact>
    Public Sub APitEntryMakesThatCarsStatusPitIn()
        Dim lScoreboard As New UIScoreboard()
        myDataDistribution.ShowRegistered(myForm, lScoreboard, lScoreboard.FilterObject, aShowForm:=False)
        FeedTwoLaps()
        TickUntil(Function() Rows(lScoreboard).Count = 3 AndAlso Rows(lScoreboard).All(Function(x) x.NumberOfLaps = 2))

        myDataDistribution.SetAllCarsToPitIn("2", False)
        TickUntil(Function() Rows(lScoreboard).Any(Function(x) x.Status <> "Running"))

        Assert.Equal({"Running", "Pit In", "Running"}, Rows(lScoreboard).OrderBy(Function(x) x.CarID).Select(Function(x) x.Status).ToArray())
    End Sub

    <Fact>
    Public Sub ACarScoreboardShowsTheLapsOfItsOwnCarOnly()
        Dim lCarScoreboard As New CarScoreboard3("2")
        myDataDistribution.ShowRegistered(myForm, lCarScoreboard, aShowForm:=False)
        Dim lLapGrid = lCarScoreboard.Controls.Find("pan_AllLaps", True).Single().Controls.OfType(Of CarScoreboardDGV)().Single()
        Dim lLaps = Function() lLapGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(x) DirectCast(x.DataBoundItem, CarScoreboardDataContainer)).Where(Function(x) x.Laptime.Value < Double.MaxValue).ToList()

        FeedTwoLaps()
        TickUntil(Function() lLaps().Count = 2)

        Assert.Equal({1, 2}, lLaps().Select(Function(x) x.LapNumber).ToArray())
        Assert.Equal({102.0, 94.0}, lLaps().Select(Function(x) x.Laptime.Value).ToArray())
    End Sub

    ''' <summary>
    ''' A session reset from the feed clears the intervals to the car behind with those to the car ahead.
    ''' </summary>
    <Fact>
    Public Sub ASessionResetClearsTheIntervalsToTheCarBehind()
        Dim lScoreboard As New UIScoreboard()
        myDataDistribution.ShowRegistered(myForm, lScoreboard, lScoreboard.FilterObject, aShowForm:=False)
        FeedTwoLaps()
        TickUntil(Function() Rows(lScoreboard).Count = 3 AndAlso Rows(lScoreboard).Any(Function(x) x.IntervalToCarBehind.Value <> Double.MaxValue))

        myDataDistribution.Feed(New SessionResetUpdateMessage() With {.CreateNewSession = False})
        TickUntil(Function() Rows(lScoreboard).All(Function(x) x.Interval.Value = Double.MaxValue))

        Assert.All(Rows(lScoreboard), Sub(x) Assert.Equal(Double.MaxValue, x.IntervalToCarBehind.Value))
    End Sub

End Class
