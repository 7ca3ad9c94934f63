Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports BrivoVik.WinFormsControls.Scoreboards
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The car scoreboard's Best Laps tab takes the bests the core sends for its car (addressed to
''' all, with the car in CarID).
''' </summary>
Public Class CarScoreboardBestsTests
    Implements IDisposable

    Private ReadOnly myForm As New Form()
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=False)

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopAndClose(myForm)
    End Sub

    <Fact>
    Public Sub TheBestLapsTabShowsTheCarsBestLapAndBestSectors()
        Dim lCarScoreboard As New CarScoreboard3("7")
        myDataDistribution.ShowRegistered(myForm, lCarScoreboard)
        Dim lBestsGrid = lCarScoreboard.Controls.Find("pan_BestLaps", True).Single().Controls.OfType(Of DataGridView)().Single()
        Dim lAllDrivers = Function() lBestsGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(x) DirectCast(x.DataBoundItem, BestLapsScoreboardDataContainer)).First(Function(x) x.DriverName = "All Drivers")
        Dim lSectors = Function() lAllDrivers().SectorList.Where(Function(x) x.SectorPriority = eSectorTypes.OnTrackSector).Select(Function(x) x.Value).ToArray()

        ' Al Kamel V2's three sectors (S1 from line 3 to 1, S2 from 1 to 2, S3 from 2 to 3); after
        ' its first lap car 7 laps in 19 + 31 + 40 s and 20 + 30 + 39 s.
        myDataDistribution.Feed(RaceSession(), New ClassInformationMessage("GT3", "GT3"), Competitor("7", "GT3", "Team A", "Porsche"), New DriverMessage("", "Anna", "7", True))
        myDataDistribution.Feed(New AlKamelPremiumProtocol().ProcessSocketStream("JSON:::{""timing"":{""session"":{""track"":{""info"":{""shortName"":""Ring"",""numberOfSectors"":3," &
                                                                                 """timingLoops"":{""a"":{""index"":0,""name"":""SF""}}}}}}}" & vbCrLf, "test"))
        myDataDistribution.Feed(New AdvSectorTimeLineCrossing("7", "3", 36000, -1, True, 0),
                                New AdvSectorTimeLineCrossing("7", "1", 36020, 20, False, 20),
                                New AdvSectorTimeLineCrossing("7", "2", 36050, 30, False, 50),
                                New AdvSectorTimeLineCrossing("7", "3", 36090, 40, True, 90),
                                Crossing("7", 90.0, 1, 90.0),
                                New AdvSectorTimeLineCrossing("7", "1", 36109, 19, False, 109),
                                New AdvSectorTimeLineCrossing("7", "2", 36140, 31, False, 140),
                                New AdvSectorTimeLineCrossing("7", "3", 36180, 40, True, 180),
                                Crossing("7", 90.0, 2, 180.0),
                                New AdvSectorTimeLineCrossing("7", "1", 36200, 20, False, 200),
                                New AdvSectorTimeLineCrossing("7", "2", 36230, 30, False, 230),
                                New AdvSectorTimeLineCrossing("7", "3", 36269, 39, True, 269),
                                Crossing("7", 89.0, 3, 269.0))
        myDataDistribution.TickUntil(Function() lSectors().SequenceEqual({19.0, 30.0, 39.0}) AndAlso lAllDrivers().BestLapTime.Value = 89.0)

        Assert.Equal(89.0, lAllDrivers().BestLapTime.Value)
        Assert.Equal({19.0, 30.0, 39.0}, lSectors())
    End Sub

End Class
