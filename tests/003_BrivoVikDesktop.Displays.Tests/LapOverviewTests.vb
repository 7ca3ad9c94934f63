Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The lap overview worksheet as the program joins it to DataDistribution: registered as an
''' update control, fed by timing messages through the feed queue.
''' </summary>
Public Class LapOverviewTests
    Implements IDisposable

    Private ReadOnly myForm As New Form()
    ' Made as the program's main window makes it: UI updates flow, its own timer and scoreboard
    ' thread run.
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=False)

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopAndClose(myForm)
    End Sub

    ''' <summary>
    ''' Registers the worksheet, not the LapOverview inside it. The overview is then found by name
    ''' among the worksheet's descendants, and Single throws unless exactly one control has that
    ''' name.
    ''' </summary>
    Private Function ShowLapOverview() As LapOverview
        Dim lWorksheet As New LapOverviewWorksheetControl()
        myDataDistribution.ShowRegistered(myForm, lWorksheet)
        Return DirectCast(lWorksheet.Controls.Find("LapOverview1", True).Single(), LapOverview)
    End Function

    Private Shared Function LapsOf(anOverview As LapOverview, aCarID As String) As List(Of LapOverviewLap)
        ' Returns an empty list when the car has no owner yet. This lets the TickUntil condition
        ' be checked safely before car 7 has arrived. Elements with a negative StartTime are left
        ' out.
        Dim lCar = anOverview.ElementOwners.OriginalList.FirstOrDefault(Function(x) x.CarID = aCarID)
        Return If(lCar Is Nothing, New List(Of LapOverviewLap), lCar.DrawableElements.Where(Function(x) x.StartTime >= 0).ToList())
    End Function

    <Fact>
    Public Sub TheLapOverviewShowsACarsLapsAndItsPitStop()
        Dim lOverview As LapOverview = ShowLapOverview()

        ' Car 7 stops on lap 3: in at 280, out at 310, and its best lap (95) on lap 2.
        myDataDistribution.Feed(RaceSession(),
            New ClassInformationMessage("GT3", "GT3"),
            Competitor("7", "GT3", "Team A", "Porsche"),
            New DriverMessage("Anna", "Alpha", "7", True),
            New HeartbeatMessage(eTrackStatus.Green, -1, 3600, 1),
            Crossing("7", 100.0, 1, 100.0),
            Crossing("7", 95.0, 2, 195.0),
            New PitInMessage("7", 280.0),
            New BasicTimeCrossingMessage("7", 110.0, 3, 305.0, True, True),
            New PitOutMessage("7", 310.0, 30.0, -1),
            Crossing("7", 100.0, 4, 405.0),
            Crossing("7", 96.0, 5, 501.0))

        ' Waits for two things: at least five laps, and an out-lap starting at 310. Five laps
        ' alone could show up before the pit-out at 310 has been applied.
        myDataDistribution.TickUntil(Function() LapsOf(lOverview, "7").Count >= 5 AndAlso LapsOf(lOverview, "7").Any(Function(x) x.IsOutLap AndAlso x.StartTime = 310.0))

        Dim lLaps = LapsOf(lOverview, "7")
        Assert.Equal({1, 2, 3, 4, 5}, lLaps.Select(Function(x) x.LapNumber))
        ' Lap 3 is built directly with its first flag True, where Crossing passes False for a car
        ' on the track. Its 110 s still stands as a lap time between 95 and 100.
        Assert.Equal({100.0, 95.0, 110.0, 100.0, 96.0}, lLaps.Select(Function(x) x.LapTime))
        ' The pit stop stands between the in-lap, ended at the pit-in, and the out-lap, begun at the pit-out.
        Dim lInLap = lLaps.Single(Function(x) x.IsInLap)
        Dim lOutLap = lLaps.Single(Function(x) x.IsOutLap)
        Assert.Equal(3, lInLap.LapNumber)
        ' Compared to 3 decimal places. The in-lap (lap 3) ends at the pit-in time, 280, not at
        ' its crossing at 305.
        Assert.Equal(280.0, lInLap.EndTime, 3)
        ' The out-lap is lap 4, the lap after the crossing at 305. It starts at the pit-out time,
        ' 310.
        Assert.Equal(4, lOutLap.LapNumber)
        Assert.Equal(310.0, lOutLap.StartTime, 3)
    End Sub

    <Fact>
    Public Sub TheWorksheetsOptionsComeBackFromTheSavedLayout()
        Dim lSaved As New LapOverviewWorksheetControl()
        Dim lOverview = DirectCast(lSaved.Controls.Find("LapOverview1", True).Single(), LapOverview)
        ' Each of the four options is set here and checked after the round trip through XML.
        lOverview.ShowPitStops = True
        lOverview.HeatMapLapsOverall = True
        lOverview.LowerThresholdForHeatMap = 2.5
        lOverview.RaceAutoScaleMode = BrivoVik.WinFormsControls.SessionOverview.BaseItems.eAutoScaleMode.Window
        Dim lDocument As New Xml.XmlDocument()
        Dim lParent = lDocument.CreateElement("Worksheet")
        lDocument.AppendChild(lParent)
        ' The saved worksheet writes under lParent. A freshly made worksheet then loads from that
        ' same element, so the values can only come from the XML.
        lSaved.SaveToXML(lParent)

        Dim lLoaded As New LapOverviewWorksheetControl()
        lLoaded.LoadFromXML(lParent)

        Dim lRestored = DirectCast(lLoaded.Controls.Find("LapOverview1", True).Single(), LapOverview)
        Assert.True(lRestored.ShowPitStops)
        Assert.True(lRestored.HeatMapLapsOverall)
        Assert.Equal(2.5, lRestored.LowerThresholdForHeatMap)
        Assert.Equal(BrivoVik.WinFormsControls.SessionOverview.BaseItems.eAutoScaleMode.Window, lRestored.RaceAutoScaleMode)
    End Sub

    <Fact>
    Public Sub TheStintAndOverallHeatMapsExcludeEachOther()
        Dim lOverview As New LapOverview()
        lOverview.HeatMapLapsOverall = True

        lOverview.HeatMapLapsByStint = True

        Assert.False(lOverview.HeatMapLapsOverall)
        lOverview.HeatMapLapsOverall = True
        Assert.False(lOverview.HeatMapLapsByStint)
    End Sub

End Class
