Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Desktop
Imports BrivoVik.WinFormsControls.Scoreboards
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The crossing order, driver and best sector scoreboards as the program joins them: registered with
''' DataDistribution and fed by timing messages through the feed queue, or handed the update
''' messages the UI update manager delivers.
''' </summary>
Public Class ScoreboardGroup1Tests
    Implements IDisposable

    Private ReadOnly myForm As New Form()
    ' Made as the program's main window makes it: UI updates flow, its own timer and scoreboard
    ' thread run.
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=False)

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopAndClose(myForm)
    End Sub

    ''' <summary>
    ''' Session, class and three cars with their drivers, then lap 1 crossed in the order 1, 2, 3.
    ''' </summary>
    Private Sub FeedRaceStart()
        myDataDistribution.Feed(RaceSession(),
             New ClassInformationMessage("GT3", "GT3"),
             Competitor("1", "GT3", "Team A", "Porsche"),
             Competitor("2", "GT3", "Team B", "Audi"),
             Competitor("3", "GT3", "Team C", "BMW"),
             New DriverMessage("Anna", "Alpha", "1", True),
             New DriverMessage("Ben", "Beta", "2", True),
             New DriverMessage("Carl", "Gamma", "3", True),
             New HeartbeatMessage(eTrackStatus.Green, -1, 3600, 1),
             Crossing("1", 100.0, 1, 100.0),
             Crossing("2", 101.0, 1, 101.0),
             Crossing("3", 103.0, 1, 103.0))
    End Sub

    Private Shared Function CrossingOrder(aGrid As DataGridView, aRow As Integer) As String()
        If aGrid.Rows.Count <= aRow Then Return {}
        Dim lLap = DirectCast(aGrid.Rows(aRow).DataBoundItem, CrossingOrderScoreboardDataContainer)
        Return lLap.ListOfCrossingOrders.Select(Function(x) x.CarID).ToArray()
    End Function

    <Fact>
    Public Sub TheCrossingOrderScoreboardShowsEachLapsCarsInTheOrderTheyCrossedTheLine()
        Dim lScoreboard As New CrossingOrderScoreboard With {.Dock = DockStyle.Fill}
        myDataDistribution.ShowRegistered(myForm, lScoreboard)
        Dim lGrid As DataGridView = lScoreboard.Controls.OfType(Of CrossingOrderScoreboardDGV).Single()

        FeedRaceStart()
        ' Lap 2: car 2 passes car 1 and leads across the line.
        myDataDistribution.Feed(Crossing("2", 93.0, 2, 194.0), Crossing("1", 95.0, 2, 195.0), Crossing("3", 96.0, 2, 199.0))

        myDataDistribution.TickUntil(Function() CrossingOrder(lGrid, 1).SequenceEqual({"2", "1", "3"}))
        Assert.Equal(2, lGrid.Rows.Count)
        Assert.Equal({"1", "2", "3"}, CrossingOrder(lGrid, 0))
        Assert.Equal({"2", "1", "3"}, CrossingOrder(lGrid, 1))
    End Sub

    <Fact>
    Public Sub TheCrossingOrderScoreboardTakesLapOneAfterTheLeaderCrossedAtLapZero()
        Dim lScoreboard As New CrossingOrderScoreboard With {.Dock = DockStyle.Fill}
        myForm.Controls.Add(lScoreboard)
        ' The leader's crossing at lap 0 is ignored; car 2 then crosses second on lap 1.
        For Each lCrossing In {("1", 0, 1, 1), ("2", 1, 2, 2)}
            lScoreboard.ReceiveUIUpdateMessage(New LapUIUpdateMessage(lCrossing.Item1, Guid.Empty, Guid.NewGuid(), Guid.Empty, lCrossing.Item2, 95.0, "", eTrackStatus.Green, 100.0, eBestType.None, 0, 0, lCrossing.Item3, 0, lCrossing.Item4, lCrossing.Item4, 0, 1, 1, False, False, False, True))
        Next
    End Sub

    <Fact>
    Public Sub TheDriverScoreboardShowsEachDriversRowAndMarksWhoIsInTheCar()
        ' Delivered as the UI update manager delivers them: to the worksheet and to its filter.
        Dim lScoreboard As New DriverScoreboard()
        myForm.Controls.Add(lScoreboard)
        myForm.Show()
        Dim lGrid As DataGridView = lScoreboard.Controls.OfType(Of DataGridView).Single()
        Dim lCar As New CarUIUpdateMessage("7", Guid.Empty, "GT3", Drawing.Color.Red, CarUIUpdateMessage.MessageType.Add, "Team A", "", "", False, Guid.Empty, "#7", BeldeVel.Core.NETStandard.Enums.eDashStyle.Solid, 1)
        lScoreboard.FilterObject.ReceiveUIUpdateMessage(lCar)
        lScoreboard.ReceiveUIUpdateMessage(lCar)
        lScoreboard.ReceiveUIUpdateMessage(New DriverUIUpdateMessage("7", Guid.Empty, "Alpha", "Gold", 12, 3600, 3500, 3600, Nothing, Nothing, Nothing, Nothing, Nothing, Double.MaxValue))
        lScoreboard.ReceiveUIUpdateMessage(New DriverUIUpdateMessage("7", Guid.Empty, "Beta", "Silver", 1, 100, 100, 100, Nothing, Nothing, Nothing, Nothing, Nothing, Double.MaxValue))
        ' Beta completes a lap in car 7, so Beta is in the car and Alpha out of it.
        lScoreboard.ReceiveUIUpdateMessage(New LapUIUpdateMessage("7", Guid.Empty, Guid.NewGuid(), Guid.Empty, 13, 95.0, "Beta", eTrackStatus.Green, 3700, False, False, 1, 1, True, 0, False, False, 36000, 1, 1))
        Application.DoEvents()

        Dim lRows = lGrid.Rows.Cast(Of DataGridViewRow).Select(Function(x) DirectCast(x.DataBoundItem, FullDriverScoreboardDataContainer)).OrderBy(Function(x) x.DriverID).ToList()
        Assert.Equal({"Alpha", "Beta"}, lRows.Select(Function(x) x.DriverID))
        Assert.All(lRows, Sub(x) Assert.Equal("GT3", x.CategoryID))
        Assert.Equal({"Gold", "Silver"}, lRows.Select(Function(x) x.DriverCategorisation))
        Assert.Equal({12.0, 1.0}, lRows.Select(Function(x) x.NumberOfLaps.Value))
        Assert.Equal({False, True}, lRows.Select(Function(x) x.IsInCar))
    End Sub

    Private Shared Sub ReceiveTrackWithoutSectors(aScoreboard As BestSectorScoreboard)
        Dim lTrack As New TrackDefinition(New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SpeedTrapInfo), New List(Of SectorInfo), New List(Of LoopInfo), "Oval", 2000.0, 4, "")
        aScoreboard.ReceiveUIUpdateMessage(New TrackUIUpdateMessage("All", 0, lTrack))
    End Sub

    Private Shared Function ShownBoards(aScoreboard As BestSectorScoreboard) As String()
        Return aScoreboard.Controls.OfType(Of BestSectorScoreboardControl).Where(Function(x) x.IsVisible).Select(Function(x) x.SectorName).ToArray()
    End Function

    <Fact>
    Public Sub TheBestSectorScoreboardShowsTheBoardsTheLayoutSelects()
        Dim lScoreboard As New BestSectorScoreboard()
        myForm.Controls.Add(lScoreboard)
        myForm.Show()
        ' A track without sectors gives the lap time, theoretical and rolling lap boards, all shown.
        ReceiveTrackWithoutSectors(lScoreboard)
        Assert.Equal({"Lap Time", "Theo", "Rolling"}, ShownBoards(lScoreboard))

        ' A layout in which only the lap time board is ticked.
        Dim lDocument As New Xml.XmlDocument()
        lDocument.LoadXml("<Worksheet><ScoreboardSelectionFilter>" &
                          "<ListOfSelectedObjects><ObjectString>Lap Time</ObjectString></ListOfSelectedObjects>" &
                          "<ListOfKnownObjects><ObjectString>Lap Time</ObjectString><ObjectString>Theo</ObjectString><ObjectString>Rolling</ObjectString></ListOfKnownObjects>" &
                          "</ScoreboardSelectionFilter></Worksheet>")
        lScoreboard.LoadFromXML(lDocument.DocumentElement)
        Assert.Equal({"Lap Time"}, ShownBoards(lScoreboard))
        ' The last shown board carries the one scroll bar.
        Assert.Equal(ScrollBars.Vertical, lScoreboard.Controls.OfType(Of BestSectorScoreboardControl).First().ScrollBars)

        ' Saved and opened again before the track is known, the boards made later keep the choice.
        Dim lSaved As New Xml.XmlDocument()
        lSaved.AppendChild(lSaved.CreateElement("Worksheet"))
        lScoreboard.SaveToXML(lSaved.DocumentElement)
        Dim lReopened As New BestSectorScoreboard()
        myForm.Controls.Add(lReopened)
        lReopened.LoadFromXML(lSaved.DocumentElement)
        ReceiveTrackWithoutSectors(lReopened)
        Assert.Equal({"Lap Time"}, ShownBoards(lReopened))
    End Sub

    <Fact>
    Public Sub TheDriverScoreboardExportsADriverNameWithQuotesAsOneCsvField()
        Dim lScoreboard As New DriverScoreboard()
        myForm.Controls.Add(lScoreboard)
        myForm.Show()
        Dim lGrid = lScoreboard.Controls.OfType(Of ScoreboardDGVInternal(Of FullDriverScoreboardDataContainer)).Single()
        Dim lCar As New CarUIUpdateMessage("7", Guid.Empty, "GT3", Drawing.Color.Red, CarUIUpdateMessage.MessageType.Add, "Team A", "", "", False, Guid.Empty, "#7", BeldeVel.Core.NETStandard.Enums.eDashStyle.Solid, 1)
        lScoreboard.FilterObject.ReceiveUIUpdateMessage(lCar)
        lScoreboard.ReceiveUIUpdateMessage(lCar)
        lScoreboard.ReceiveUIUpdateMessage(New DriverUIUpdateMessage("7", Guid.Empty, "Tom ""TJ"" Hale", "Gold", 12, 3600, 3500, 3600, Nothing, Nothing, Nothing, Nothing, Nothing, Double.MaxValue))
        Application.DoEvents()

        Dim lPath As String = IO.Path.GetTempFileName()
        Try
            lGrid.ExportScoreboardToCsv(lPath)
            Assert.Contains("""Tom """"TJ"""" Hale""", IO.File.ReadAllText(lPath))
        Finally
            IO.File.Delete(lPath)
        End Try
    End Sub

End Class
