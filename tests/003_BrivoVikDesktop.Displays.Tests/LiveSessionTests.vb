Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop
Imports BrivoVik.WinFormsControls.Scoreboards
Imports BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The displays of a session fed as RMonitor records (three cars in two classes, two laps each),
''' read by the RMonitor parser and put through DataDistribution's feed queue.
''' </summary>
Public Class LiveSessionTests
    Implements IDisposable

    Private ReadOnly myForm As New Form()
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=False)
    ''' <summary>
    ''' One RMonitor parser per test instance, shared by every FeedRMonitor call in that test.
    ''' </summary>
    Private ReadOnly myParser As New RMonitorProtocol()

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopAndClose(myForm)
    End Sub

    Private Sub FeedRMonitor(ParamArray aRecords As String())
        ' The records are joined by CRLF with a trailing CRLF, so the last record is terminated as
        ' well. The messages the parser returns go through DataDistribution's feed queue.
        myDataDistribution.Feed(myParser.ProcessSocketStream(String.Join(vbCrLf, aRecords) & vbCrLf, "feed"))
    End Sub

    ''' <summary>
    ''' The track of one sector (the whole lap), then car 1 (GT3) laps in 100 and 95, car 2 (GT3)
    ''' in 101 and 97, car 3 (GT4) in 110 and 108.
    ''' </summary>
    Private Sub FeedTwoLaps()
        ' The $J records give each car's lap time and total time. Car 1 runs 100 s then 95 s
        ' (total 195). Car 2 runs 101 then 97 (total 198). Car 3 runs 110 then 108 (total 218).
        ' Cars 1 and 2 are in class 1 (GT3) and car 3 in class 2 (GT4).
        FeedRMonitor("$B,5,""Race 1""", "$I,""12:00:00.000"",""15 Dec 26""", "$C,1,""GT3""", "$C,2,""GT4""",
                     "$A,""1"",""1001"",1,""Alpha"",""Anna"",""GER"",1", "$A,""2"",""1002"",1,""Beta"",""Ben"",""GER"",1",
                     "$A,""3"",""1003"",2,""Gamma"",""Carl"",""GER"",2", "$F,9999,""00:00:00"",""12:00:00"",""00:00:00"",""Green """,
                     "$J,""1"",""00:01:40.000"",""00:01:40.000""", "$J,""2"",""00:01:41.000"",""00:01:41.000""", "$J,""3"",""00:01:50.000"",""00:01:50.000""",
                     "$J,""1"",""00:01:35.000"",""00:03:15.000""", "$J,""2"",""00:01:37.000"",""00:03:18.000""", "$J,""3"",""00:01:48.000"",""00:03:38.000""")
    End Sub

    Private Shared Function Rows(Of T)(aGrid As DataGridView) As List(Of T)
        ' Uses DirectCast, so a row bound to an item that is not a T throws InvalidCastException
        ' instead of being skipped.
        Return aGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(x) DirectCast(x.DataBoundItem, T)).ToList()
    End Function

    ''' <summary>
    ''' Each car's minimum lap in car-ID order: min(100, 95) = 95, min(101, 97) = 97, min(110, 108)
    ''' = 108. The track has a single sector, so the best sector equals the best lap, and the sector
    ''' tests reuse this array.
    ''' </summary>
    Private Shared ReadOnly BestLaps As Double() = {95.0, 97.0, 108.0}

    <Fact>
    Public Sub TheMainScoreboardShowsEachCarsBestLap()
        Dim lScoreboard As New UIScoreboard()
        ' Registered with its filter first, but the form is not shown.
        myDataDistribution.ShowRegistered(myForm, lScoreboard, lScoreboard.FilterObject, aShowForm:=False)
        Dim lBests = Function() Rows(Of UIScoreboardDataContainer)(lScoreboard.dgv_MainGridView).OrderBy(Function(x) x.CarID).Select(Function(x) x.BestLapTime.Value).ToArray()

        FeedTwoLaps()
        ' No message loop, as in MainScoreboardTests (the grid's column rebuild under Mono).
        myDataDistribution.TickUntil(Function() lBests().SequenceEqual(BestLaps), aRunMessageLoop:=False)

        Assert.Equal(BestLaps, lBests())
    End Sub

    <Fact>
    Public Sub ACarScoreboardOpenedAfterTheLapsShowsTheStoredLaps()
        ' The stored laps come from the session database.
        Dim lDirectory As String = myDataDistribution.ConnectNewSessionDatabase()
        FeedTwoLaps()
        ' Waits until DataScoreboard has two laps for car 1, so the laps are stored before the car
        ' scoreboard exists. ToArray copies the list before Any searches it.
        myDataDistribution.TickUntil(Function() myDataDistribution.DataScoreboard.ListOfCars.ToArray().Any(Function(x) x.CarID = "1" AndAlso x.NumberOfLapsCompleted = 2), aRunMessageLoop:=False)

        Dim lCarScoreboard As New CarScoreboard3("1")
        ' Registered only after the laps were fed, so the two rows it shows can only come from the
        ' stored laps.
        myDataDistribution.ShowRegistered(myForm, lCarScoreboard, aShowForm:=False)
        Dim lLapGrid = lCarScoreboard.Controls.Find("pan_AllLaps", True).Single().Controls.OfType(Of CarScoreboardDGV)().Single()
        ' Keeps only rows with a real lap time. Rows holding Double.MaxValue are left out.
        Dim lLaps = Function() Rows(Of CarScoreboardDataContainer)(lLapGrid).Where(Function(x) x.Laptime.Value < Double.MaxValue).Select(Function(x) x.Laptime.Value).ToArray()
        myDataDistribution.TickUntil(Function() lLaps().Length = 2, aRunMessageLoop:=False)
        ' Disconnects and deletes the folder before the assert. An IOException from the delete is
        ' swallowed.
        myDataDistribution.DisconnectSessionDatabase(lDirectory)

        Assert.Equal({100.0, 95.0}, lLaps())
    End Sub

    <Fact>
    Public Sub ACarScoreboardTakesTheUserOptionsInItsBatchOfStoredLaps()
        ' A batch as the UI update manager hands it: the user options among the stored laps.
        Dim lCarScoreboard As New CarScoreboard3("1")
        ' Placed on the form but not registered. Messages are handed straight to
        ' ReceiveUIUpdateMessage.
        myForm.Controls.Add(lCarScoreboard)
        Dim lLapGrid = lCarScoreboard.Controls.Find("pan_AllLaps", True).Single().Controls.OfType(Of CarScoreboardDGV)().Single()
        lCarScoreboard.ReceiveUIUpdateMessage(New BulkRefreshDataUIUpdateMessage(lCarScoreboard.ControlID, New List(Of IUIUpdateMessage) From {
            New LapUIUpdateMessage("1", Guid.Empty, Guid.NewGuid(), Guid.Empty, 1, 100.0, "Alpha", eTrackStatus.Green, 100, False, False, 1, 1, True, 0, False, False, 36100, 1, 1),
            New UserOptionsUIUpdateMessage(Guid.Empty, 5, 20, 5, 3, False),
            New LapUIUpdateMessage("1", Guid.Empty, Guid.NewGuid(), Guid.Empty, 2, 95.0, "Alpha", eTrackStatus.Green, 195, False, False, 1, 1, True, 0, False, False, 36195, 1, 2)},
            eBulkMessageSource.DatabaseInitialization))

        ' Both laps land even though the options message sits between them in the batch.
        Assert.Equal({100.0, 95.0}, Rows(Of CarScoreboardDataContainer)(lLapGrid).Where(Function(x) x.Laptime.Value < Double.MaxValue).Select(Function(x) x.Laptime.Value).ToArray())
    End Sub

    <Fact>
    Public Sub ACarScoreboardPassesOverALapNumberedZero()
        Dim lCarScoreboard As New CarScoreboard3("1")
        myForm.Controls.Add(lCarScoreboard)
        Dim lLapGrid = lCarScoreboard.Controls.Find("pan_AllLaps", True).Single().Controls.OfType(Of CarScoreboardDGV)().Single()

        ' A lap numbered 0 with time 0 is sent first. Only lap 1's 100 s may appear in the grid.
        lCarScoreboard.ReceiveUIUpdateMessage(New LapUIUpdateMessage("1", Guid.Empty, Guid.NewGuid(), Guid.Empty, 0, 0, "Alpha", eTrackStatus.Green, 0, False, False, 1, 1, True, 0, False, False, 36000, 1, 0))
        lCarScoreboard.ReceiveUIUpdateMessage(New LapUIUpdateMessage("1", Guid.Empty, Guid.NewGuid(), Guid.Empty, 1, 100.0, "Alpha", eTrackStatus.Green, 100, False, False, 1, 1, True, 0, False, False, 36100, 1, 1))

        Assert.Equal({100.0}, Rows(Of CarScoreboardDataContainer)(lLapGrid).Where(Function(x) x.Laptime.Value < Double.MaxValue).Select(Function(x) x.Laptime.Value).ToArray())
    End Sub

    <Fact>
    Public Sub ACarScoreboardGivesAnOutDriverToItsStopWhenEarlierStopsAreMissing()
        Dim lCarScoreboard As New CarScoreboard3("1")
        myForm.Controls.Add(lCarScoreboard)
        Dim lPitGrid = lCarScoreboard.Controls.Find("pan_PitStops", True).Single().Controls.OfType(Of DataGridView)().Single()

        ' Stop 3 comes first (stops 1 and 2 were missed), then its out driver.
        lCarScoreboard.ReceiveUIUpdateMessage(New PitstopUIUpdateMessage("1", Guid.Empty, 3, 30, 60.0, 3000.0, 39000.0, 3060.0, 39060.0, "Anna", "", eTrackStatus.Green, PitstopUIUpdateMessage.PitStopMessageType.NewStop, False, 60.0, 31, 10))
        ' The same stop 3, now of type UpdateOutDriver, carrying "Ben" as the out driver.
        lCarScoreboard.ReceiveUIUpdateMessage(New PitstopUIUpdateMessage("1", Guid.Empty, 3, 30, 60.0, 3000.0, 39000.0, 3060.0, 39060.0, "Anna", "Ben", eTrackStatus.Green, PitstopUIUpdateMessage.PitStopMessageType.UpdateOutDriver, False, 60.0, 31, 10))

        Dim lStops = Rows(Of PitStopScoreboardDataContainer)(lPitGrid)
        ' Stops 1 and 2 get rows of their own, so stop 3 sits at position 2, where its out driver
        ' is checked.
        Assert.Equal({1, 2, 3}, lStops.Select(Function(x) x.PitStopIndex).ToArray())
        Assert.Equal("Ben", lStops(2).FullOutDriverName)
    End Sub

    <Fact>
    Public Sub ACarScoreboardPutsAPitInIntoTheStopRowItsInLapMade()
        Dim lCarScoreboard As New CarScoreboard3("1")
        myForm.Controls.Add(lCarScoreboard)
        Dim lPitGrid = lCarScoreboard.Controls.Find("pan_PitStops", True).Single().Controls.OfType(Of DataGridView)().Single()

        ' The in lap of stop 1 comes before its pit-in, then stop 2 ends.
        lCarScoreboard.ReceiveUIUpdateMessage(New InOutLapUIUpdateMessage("1", Guid.Empty, eInOutLapType.InLap, 1, 110.0, 10, 10))
        ' The pit-in of stop 1 on lap 10 arrives after its in lap has already made the row.
        lCarScoreboard.ReceiveUIUpdateMessage(New PitstopUIUpdateMessage("1", Guid.Empty, 1, 10, 1000.0, 37000.0, PitstopUIUpdateMessage.PitStopMessageType.PitIn, 10, "Anna", eTrackStatus.Green))
        lCarScoreboard.ReceiveUIUpdateMessage(New PitstopUIUpdateMessage("1", Guid.Empty, 2, 20, 60.0, 2000.0, 38000.0, 2060.0, 38060.0, "Anna", "Ben", eTrackStatus.Green, PitstopUIUpdateMessage.PitStopMessageType.NewStop, False, 60.0, 21, 10))

        Dim lStops = Rows(Of PitStopScoreboardDataContainer)(lPitGrid)
        Assert.Equal({1, 2}, lStops.Select(Function(x) x.PitStopIndex).ToArray())
        ' Lap numbers 10 and 20: the pit-in filled stop 1's existing row rather than adding a
        ' third.
        Assert.Equal({10, 20}, lStops.Select(Function(x) x.LapNumber).ToArray())
    End Sub

    <Fact>
    Public Sub TheBestSectorScoreboardShowsEachCarsBestSector()
        Dim lScoreboard As New BestSectorScoreboard()
        myDataDistribution.ShowRegistered(myForm, lScoreboard, lScoreboard.FilterObject)
        ' The S1 control may not exist until sector data arrives. FirstOrDefault then gives
        ' Nothing and lBests an empty array, which never equals BestLaps, so the wait continues.
        Dim lSector = Function() lScoreboard.Controls.OfType(Of BestSectorScoreboardControl)().FirstOrDefault(Function(x) x.SectorName = "S1")
        Dim lBests = Function() If(lSector() Is Nothing, {}, Rows(Of BestSectorScoreboardDataContainer)(lSector()).OrderBy(Function(x) x.CarID).Select(Function(x) x.SectorTime.Value).ToArray())

        FeedTwoLaps()
        myDataDistribution.TickUntil(Function() lBests().SequenceEqual(BestLaps))

        Assert.Equal(BestLaps, lBests())
    End Sub

    <Fact>
    Public Sub TheLapAnalysisShowsEachCarsBestSector()
        Dim lScoreboard As New LapAnalysisScoreboard()
        myDataDistribution.ShowRegistered(myForm, lScoreboard, lScoreboard.FilterObject)
        Dim lGrid As DataGridView = lScoreboard.Controls.OfType(Of DataGridView).Single()
        Dim lBests = Function() Rows(Of LapAnalysisScoreboardDataContainer)(lGrid).Where(Function(x) x.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer).
                                OrderBy(Function(x) x.CarID).Select(Function(x) x.SectorList.Select(Function(y) y.Value).Min()).ToArray()

        FeedTwoLaps()
        myDataDistribution.TickUntil(Function() lBests().SequenceEqual(BestLaps))

        Assert.Equal(BestLaps, lBests())
    End Sub

    <Fact>
    Public Sub TheInOutLapScoreboardDropsAPitInOfACarItHasNotSeen()
        Dim lScoreboard As New InOutLapScoreboardControl()

        ' Car 9 was never announced to this stand-alone control, so its pit-in must leave Items
        ' empty.
        lScoreboard.HandlePitstopUIUpdateMessage(New PitstopUIUpdateMessage("9", Guid.Empty, 1, 5, 500, 36500, PitstopUIUpdateMessage.PitStopMessageType.PitIn, 5, "Anna", eTrackStatus.Green), True)

        Assert.Empty(lScoreboard.Items)
    End Sub

    <Fact>
    Public Sub ThePitStopScoreboardTotalsTheStopTime()
        Dim lScoreboard As New MainPitStopScoreboard()
        myDataDistribution.ShowRegistered(myForm, lScoreboard, lScoreboard.FilterObject)
        Dim lGrid As DataGridView = lScoreboard.Controls.OfType(Of DataGridView).Single()
        Dim lCar1 = Function() Rows(Of MainPitStopScoreboardDataContainer)(lGrid).FirstOrDefault(Function(x) x.CarID = "1")

        FeedTwoLaps()
        ' The pit-in at 200 and pit-out at 230 carry a stop time of 30. One stop therefore totals
        ' 30.0.
        myDataDistribution.Feed(New PitInMessage("1", 200.0, -1), New PitOutMessage("1", 230.0, 30.0, -1))
        myDataDistribution.TickUntil(Function() lCar1() IsNot Nothing AndAlso lCar1().TotalPitStopTime.Value = 30.0)
        ' Its filter's timer is stopped as closing the worksheet's filter does.
        lScoreboard.FilterObject.Dispose()

        Assert.Equal(1.0, lCar1().NumberOfPitstops.Value)
        Assert.Equal(30.0, lCar1().TotalPitStopTime.Value)
    End Sub

    <Fact>
    Public Sub TheConnectionStatusShowsTheFeedsTimeOfDaySkew()
        Dim lStatus As New ConnectionStatusWorksheet()
        myDataDistribution.ShowRegistered(myForm, lStatus)
        Dim lLabel As Label = DirectCast(lStatus.Controls.Find("lbl_TodSkew", True).Single(), Label)
        ' Strips the "TOD skew:" prefix and the " s" suffix. Text that still does not parse gives
        ' NaN, and since Math.Abs(NaN) < 86400 is False, the wait below keeps ticking until a
        ' number shows.
        Dim lSkew = Function()
                        Dim lValue As Double
                        Return If(Double.TryParse(lLabel.Text.Replace("TOD skew:", "").Replace(" s", ""), lValue), lValue, Double.NaN)
                    End Function

        ' The timing system's clock, in seconds since midnight, 20 s ahead of the UTC clock (a
        ' jump of the clock is taken at its second heartbeat).
        Dim lHeartbeat As String = "$F,9999,""00:00:00"",""" & Date.UtcNow.AddSeconds(20).ToString("HH:mm:ss.fff") & """,""00:10:00"",""Green """
        ' The same heartbeat is sent twice, since the clock jump is only taken at the second one.
        FeedRMonitor("$B,5,""Race 1""", lHeartbeat, lHeartbeat)
        myDataDistribution.TickUntil(Function() Math.Abs(lSkew()) < 86400)

        ' Allows 19 to 21 s for time passing between building the record and reading the label.
        ' The label text is passed as the failure message.
        Assert.True(lSkew() >= 19.0 AndAlso lSkew() <= 21.0, lLabel.Text)
    End Sub

End Class
