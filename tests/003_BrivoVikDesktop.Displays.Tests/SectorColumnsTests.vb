Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports BrivoVik.WinFormsControls.Scoreboards
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The sector columns that the scoreboards take from the track of a three-sector Al Kamel V2 feed,
''' each scoreboard after the sector types that its GetSectorListColumns names.
''' </summary>
Public Class SectorColumnsTests
    Implements IDisposable

    Private ReadOnly myForm As New Form()
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=False)

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopAndClose(myForm)
    End Sub

    ''' <summary>
    ''' A class, car 7 and its driver, Al Kamel V2's track frame (S1 from line 3 to 1, S2 from 1 to
    ''' 2, S3 from 2 to 3, and a speed trap), then car 7 laps it in 20 + 30 + 40 s and then in the
    ''' sector times of each of aLaps.
    ''' </summary>
    Private Sub FeedLapsOfThreeSectors(ParamArray aLaps As Double()())
        myDataDistribution.Feed(RaceSession(), New ClassInformationMessage("GT3", "GT3"), Competitor("7", "GT3", "Team A", "Porsche"), New DriverMessage("", "Anna", "7", True))
        myDataDistribution.Feed(New AlKamelPremiumProtocol().ProcessSocketStream("JSON:::{""timing"":{""session"":{""track"":{""info"":{""shortName"":""Ring"",""numberOfSectors"":3," &
                                                                                 """timingLoops"":{""a"":{""index"":0,""name"":""SF""}}}}}}}" & vbCrLf, "test"))
        Dim lMessages As New List(Of BaseTimingMessage) From {New AdvSectorTimeLineCrossing("7", "3", 36000, -1, True, 0)}
        Dim lTime As Double = 0
        Dim lLapNumber As Integer = 0
        For Each lLap In {New Double() {20, 30, 40}}.Concat(aLaps)
            For lSector = 0 To 2
                lTime += lLap(lSector)
                lMessages.Add(New AdvSectorTimeLineCrossing("7", CStr(lSector + 1), 36000 + lTime, lLap(lSector), lSector = 2, lTime))
            Next
            lLapNumber += 1
            lMessages.Add(Crossing("7", lLap.Sum(), lLapNumber, lTime))
        Next
        myDataDistribution.Feed(lMessages.ToArray())
    End Sub

    Private Shared Function SectorTimes(aList As SectorList2) As Double()
        Return aList.Where(Function(x) x.SectorPriority = eSectorTypes.OnTrackSector).Select(Function(x) x.Value).ToArray()
    End Function

    <Fact>
    Public Sub TheCarsLapsScoreboardShowsATimeInAColumnPerSector()
        Dim lCarScoreboard As New CarScoreboard3("7")
        myDataDistribution.ShowRegistered(myForm, lCarScoreboard)
        Dim lLapGrid = lCarScoreboard.Controls.Find("pan_AllLaps", True).Single().Controls.OfType(Of CarScoreboardDGV)().Single()
        Dim lLap = Function() lLapGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(x) DirectCast(x.DataBoundItem, CarScoreboardDataContainer)).FirstOrDefault(Function(x) x.LapNumber = 1)

        FeedLapsOfThreeSectors({19, 29, 39})
        myDataDistribution.TickUntil(Function() lLap() IsNot Nothing AndAlso SectorTimes(lLap().SectorList).SequenceEqual({20.0, 30.0, 40.0}))

        Assert.Equal({20.0, 30.0, 40.0}, SectorTimes(lLap().SectorList))
        ' A column for each sector and one for the speed trap.
        Assert.Equal(4, lLapGrid.Columns.Cast(Of DataGridViewColumn)().Count(Function(x) x.DataPropertyName.StartsWith("SectorList[")))
    End Sub

    <Fact>
    Public Sub TheLapAnalysisShowsEachSectorOnce()
        Dim lScoreboard As New LapAnalysisScoreboard()
        myDataDistribution.ShowRegistered(myForm, lScoreboard, lScoreboard.FilterObject)
        Dim lGrid As DataGridView = lScoreboard.Controls.OfType(Of DataGridView).Single()
        Dim lCar = Function() lGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(x) DirectCast(x.DataBoundItem, LapAnalysisScoreboardDataContainer)).
                              FirstOrDefault(Function(x) x.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer)

        FeedLapsOfThreeSectors({19, 29, 39})
        myDataDistribution.TickUntil(Function() lCar() IsNot Nothing AndAlso SectorTimes(lCar().SectorList).Contains(39.0))

        ' The car's best sectors, each in the one column of its sector.
        Assert.Equal({19.0, 29.0, 39.0}, lCar().SectorList.Select(Function(x) x.Value).ToArray())
    End Sub

    <Fact>
    Public Sub TheCarsBestLapsTabShowsItsBestLapAndBestSectors()
        Dim lCarScoreboard As New CarScoreboard3("7")
        myDataDistribution.ShowRegistered(myForm, lCarScoreboard)
        Dim lBestsGrid = lCarScoreboard.Controls.Find("pan_BestLaps", True).Single().Controls.OfType(Of DataGridView)().Single()
        Dim lAllDrivers = Function() lBestsGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(x) DirectCast(x.DataBoundItem, BestLapsScoreboardDataContainer)).First(Function(x) x.DriverName = "All Drivers")

        ' The core sends car 7's bests addressed to all, with the car in CarID.
        FeedLapsOfThreeSectors({19, 31, 40}, {20, 30, 39})
        myDataDistribution.TickUntil(Function() SectorTimes(lAllDrivers().SectorList).SequenceEqual({19.0, 30.0, 39.0}) AndAlso lAllDrivers().BestLapTime.Value = 89.0)

        Assert.Equal(89.0, lAllDrivers().BestLapTime.Value)
        Assert.Equal({19.0, 30.0, 39.0}, SectorTimes(lAllDrivers().SectorList))
    End Sub

    <Fact>
    Public Sub TheGhostSectorPlugInStartsAScreenWithAReset()
        Dim lPlugIn As New GhostSectorPlugIn(myDataDistribution.UIUpdateManager, myDataDistribution.DbInbox, myDataDistribution.DatabaseSharedMem)

        Dim lMessages = lPlugIn.GetInitializationMessages(Guid.NewGuid())

        Assert.IsType(Of Global.BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages.GhostSectorResetUIUpdateMessage)(Assert.Single(lMessages))
    End Sub

End Class
