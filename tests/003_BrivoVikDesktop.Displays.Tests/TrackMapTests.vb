Imports BeldeVel.Core.NETStandard.GeographicLib
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Desktop
Imports BrivoVik.WinFormsControls.GpsData
Imports BrivoVik.WinFormsControls.TrackMaps.GapTrackMap
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The full track map as the program joins it to DataDistribution: the track's contour comes as
''' the track item sends it, cars and their GPS points come through the feed queue, and the UI
''' update tick places and paints the cars.
''' </summary>
Public Class TrackMapTests
    Implements IDisposable

    Private ReadOnly myForm As New Form With {.ClientSize = New Drawing.Size(300, 300)}
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=False)

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopAndClose(myForm)
    End Sub

    ''' <summary>
    ''' A small rectangular track (about 110 m by 80 m) walked anticlockwise from its south-west
    ''' corner, ten points a side; each point holds its latitude and longitude and, as X and Y, its
    ''' UTM easting and northing.
    ''' </summary>
    Friend Shared Function RectangleTrack() As TrackMapDefinition
        Dim lCorners = {(45.0, 9.0), (45.0, 9.001), (45.001, 9.001), (45.001, 9.0), (45.0, 9.0)}
        Dim lDefinition As New TrackMapDefinition()
        Dim lDistance As Double = 0
        For lSide As Integer = 0 To 3
            For lStep As Integer = 0 To 9
                Dim lLatitude As Double = lCorners(lSide).Item1 + (lCorners(lSide + 1).Item1 - lCorners(lSide).Item1) * lStep / 10
                Dim lLongitude As Double = lCorners(lSide).Item2 + (lCorners(lSide + 1).Item2 - lCorners(lSide).Item2) * lStep / 10
                Dim lUtm As New GeoCoords(lLatitude, lLongitude, -1)
                If lDefinition.Points.Count > 0 Then
                    Dim lLast As TrackMapPoint = lDefinition.Points.Last()
                    lDistance += Math.Sqrt((lUtm.Easting - lLast.X) ^ 2 + (lUtm.Northing - lLast.Y) ^ 2)
                End If
                lDefinition.Points.Add(New TrackMapPoint With {.Latitude = lLatitude, .Longitude = lLongitude, .X = lUtm.Easting, .Y = lUtm.Northing, .Distance = lDistance})
            Next
        Next
        ' Two sectors: the south and east sides, then the north and west sides.
        Dim lHalf As Double = lDefinition.Points(20).Distance
        lDefinition.Sectors.Add(New TrackMapSector With {.Name = "S1", .Index = 0, .StartDistance = 0, .Length = lHalf})
        lDefinition.Sectors.Add(New TrackMapSector With {.Name = "S2", .Index = 1, .StartDistance = lHalf, .Length = lDistance - lHalf})
        Return lDefinition
    End Function

    <Fact>
    Public Sub TheFullTrackMapPlacesACarFromItsGpsPositionOnTheTrackContour()
        Dim lMap As New FullTrackMap2 With {.CarPositionMode = eFullTrackMapCarPositionMode.GPS, .CarScalingValue = 100}
        myDataDistribution.ShowRegistered(myForm, lMap)

        Dim lTrack As TrackMapDefinition = RectangleTrack()
        ' The track item sends the active track's contour to every display.
        myDataDistribution.SendUIUpdateMessage(New TrackContourUIUpdateMessage2(lTrack))
        ' Car 7 is on the track's east side, three steps north of the south-east corner.
        Dim lOnTrack As TrackMapPoint = lTrack.Points(13)
        myDataDistribution.Feed(RaceSession(),
            Competitor("7", "GT3", "Team A", "Porsche"),
            New CarGpsPointMessage(DateTime.Now, "7", lOnTrack.Latitude, lOnTrack.Longitude, 50, False, False, True, eGpsPointValidity.GPS Or eGpsPointValidity.All, Nothing))

        Dim lCar As FullTrackMapCar2 = Nothing
        myDataDistribution.TickUntil(Function()
                                         lCar = lMap.ListOfCars.OfType(Of FullTrackMapCar2).FirstOrDefault(Function(c) c.CarID = "7")
                                         Return lCar IsNot Nothing AndAlso lCar.GpsX <> 0 AndAlso lCar.X > 0
                                     End Function)

        ' The contour is fitted, centred, into the map with a 35 pixel margin (the margin of a map
        ' this small), keeping its shape; north is up. The car's marker (radius 14 at half size)
        ' must be centred on the drawn contour point.
        Dim lMinX As Double = lTrack.Points.Min(Function(p) p.X), lMaxX As Double = lTrack.Points.Max(Function(p) p.X)
        Dim lMinY As Double = lTrack.Points.Min(Function(p) p.Y), lMaxY As Double = lTrack.Points.Max(Function(p) p.Y)
        Dim lFactor As Double = Math.Min((lMap.Width - 70) / (lMaxX - lMinX), (lMap.Height - 70) / (lMaxY - lMinY))
        Dim lExpectedX As Double = lMap.Width / 2 + (lOnTrack.X - (lMinX + lMaxX) / 2) * lFactor
        Dim lExpectedY As Double = lMap.Height / 2 - (lOnTrack.Y - (lMinY + lMaxY) / 2) * lFactor

        Assert.NotNull(lCar)
        Assert.Equal(lExpectedX, lCar.X + 7, 3)
        Assert.Equal(lExpectedY, lCar.Y + 7, 3)
    End Sub

    <Fact>
    Public Sub APointThatIsNoGpsFixMovesNoCar()
        Dim lMap As New FullTrackMap2 With {.CarPositionMode = eFullTrackMapCarPositionMode.GPS}
        myDataDistribution.ShowRegistered(myForm, lMap)
        Dim lTrack As TrackMapDefinition = RectangleTrack()
        myDataDistribution.SendUIUpdateMessage(New TrackContourUIUpdateMessage2(lTrack))

        ' Car 8's point is a telemetry sample without a position, car 7's a GPS fix.
        myDataDistribution.Feed(RaceSession(),
            Competitor("7", "GT3", "Team A", "Porsche"),
            Competitor("8", "GT3", "Team B", "Audi"),
            New CarGpsPointMessage(DateTime.Now, "8", lTrack.Points(5).Latitude, lTrack.Points(5).Longitude, 50, False, False, True, eGpsPointValidity.NotLocatedSatellite, Nothing),
            New CarGpsPointMessage(DateTime.Now, "7", lTrack.Points(5).Latitude, lTrack.Points(5).Longitude, 50, False, False, True, eGpsPointValidity.GPS, Nothing))

        myDataDistribution.TickUntil(Function() lMap.ListOfCars.Count = 2 AndAlso lMap.ListOfCars.OfType(Of FullTrackMapCar2).Any(Function(c) c.CarID = "7" AndAlso c.GpsX <> 0))

        Dim lCars = lMap.ListOfCars.OfType(Of FullTrackMapCar2).ToDictionary(Function(c) c.CarID)
        Assert.NotEqual(0.0, lCars("7").GpsX)
        Assert.Equal(0.0, lCars("8").GpsX)
        Assert.Equal(0.0, lCars("8").GpsY)
    End Sub

    <Fact>
    Public Sub AlKamelGpsPointsPlaceTheCarOnTheFullTrackMapAndFillTheSpeedTracesLapInKmh()
        Dim lDirectory As String = myDataDistribution.ConnectNewSessionDatabase()
        Try
            Dim lMap As New FullTrackMap2 With {.CarPositionMode = eFullTrackMapCarPositionMode.GPS}
            myDataDistribution.ShowRegistered(myForm, lMap)
            myDataDistribution.SendUIUpdateMessage(New TrackContourUIUpdateMessage2(RectangleTrack()))
            myDataDistribution.Feed(RaceSession(), Competitor("7", "GT3", "Team A", "Porsche"), Crossing("7", 60.0, 1, 60.0))
            ' The feed's rgps lines, ten a second: car 7 drives north up the east side, 2 m a step.
            Dim lParser As New AlKamelPremiumProtocol()
            For i As Integer = 0 To 9
                myDataDistribution.Feed(lParser.ProcessSocketStream($"JSON:::{{""rgps"":{{""7"":{{""lat"":{45000000 + 18 * i},""lon"":9001000}}}}}}" & vbCrLf, "test"))
            Next
            myDataDistribution.Feed(Crossing("7", 61.0, 2, 121.0))
            myDataDistribution.TickUntil(Function() lMap.ListOfCars.OfType(Of FullTrackMapCar2).Any(Function(c) c.CarID = "7" AndAlso c.GpsX <> 0) AndAlso
                                             BaseDatabaseInterface.GetDBContext(BrivoVikCoreGlobals.eSoftwareMode.Local).LapTables.Count() >= 2)

            ' The speed trace's Add Laps, with the car's laps ticked in the lap selection.
            Dim lTrace As New GpsSpeedTraceControl()
            myForm.Controls.Add(lTrace)
            Dim lAnswer As EventHandler = Sub(s, e)
                                              For Each lSelect In Application.OpenForms.OfType(Of SelectLapsForGPSAnalysisForm)().Where(Function(f) f.Visible).ToList()
                                                  For Each lSession As TreeNode In lSelect.Controls.OfType(Of TreeView)().Single().Nodes
                                                      For Each lCar As TreeNode In lSession.Nodes
                                                          For Each lLap As TreeNode In lCar.Nodes
                                                              lLap.Checked = True
                                                          Next
                                                      Next
                                                  Next
                                                  lSelect.DialogResult = DialogResult.OK
                                              Next
                                          End Sub
            AddHandler Application.Idle, lAnswer
            lTrace.GetRibbonBar()(0).Items.OfType(Of DevComponents.DotNetBar.ButtonItem)().Single(Function(b) b.Text = "Add Laps").PerformClick()
            RemoveHandler Application.Idle, lAnswer

            ' 2 m each tenth of a second is 20 m/s, plotted as 72 km/h.
            Dim lPoints = lTrace.CurrentlyShownLaps.Single().Lap.Lap.GpsPoints
            Assert.Equal(10, lPoints.Count)
            Assert.InRange(lPoints.Last().SpeedForGraph, 71.0, 73.0)
        Finally
            myDataDistribution.DisconnectSessionDatabase(lDirectory)
        End Try
    End Sub

    <Fact>
    Public Sub AnOnTrackSectorCrossingMovesTheCarOnTheFullTrackMapAndTheGapTrackMap()
        Dim lMap As New FullTrackMap2()
        Dim lGapMap As New GapTrackMapControl()
        myDataDistribution.ShowRegistered(myForm, lMap)
        myDataDistribution.ShowRegistered(myForm, lGapMap)
        ' Al Kamel's track frame: sectors S1 (line 3 to 1), S2 (1 to 2) and S3 (2 to 3).
        Dim lTrack = New AlKamelPremiumProtocol().ProcessSocketStream("JSON:::{""timing"":{""session"":{""track"":{""info"":{""shortName"":""Ring"",""numberOfSectors"":3," &
                                                                      """timingLoops"":{""a"":{""index"":0,""name"":""SF""}}}}}}}" & vbCrLf, "test")
        myDataDistribution.Feed(RaceSession(), Competitor("7", "GT3", "Team A", "Porsche"))
        myDataDistribution.Feed(lTrack)
        Dim lCar As FullTrackMapCar2 = Nothing
        Dim lGapCar As GapTrackMapCar = Nothing
        myDataDistribution.TickUntil(Function()
                                         lCar = lMap.ListOfCars.OfType(Of FullTrackMapCar2).FirstOrDefault(Function(c) c.CarID = "7")
                                         lGapCar = lGapMap.ListOfCars.OfType(Of GapTrackMapCar).FirstOrDefault(Function(c) c.CarID = "7")
                                         Return lCar IsNot Nothing AndAlso lGapCar IsNot Nothing
                                     End Function)
        Dim lBefore As Date = lCar.LastComputerTimeOfSectorCrossing

        ' Car 7 crosses the line, then the end of S1 into S2.
        myDataDistribution.Feed(New AdvSectorTimeLineCrossing("7", "3", 36000, -1, True, 0),
                                New AdvSectorTimeLineCrossing("7", "1", 36020, 20, False, 20))
        myDataDistribution.TickUntil(Function() lCar.LastComputerTimeOfSectorCrossing > lBefore AndAlso lGapCar.CurrentSectorIndex = 1)

        Assert.True(lCar.LastComputerTimeOfSectorCrossing > lBefore)
        Assert.Equal(1, lGapCar.CurrentSectorIndex)
    End Sub

    ''' <summary>
    ''' A car's best sector time as the program announces it: an overall best, at the line.
    ''' </summary>
    Private Shared Function BestSector(aCarID As String, aSector As String, anIndex As Integer, aTime As Double) As BestSectorUIUpdateMessage
        Return New BestSectorUIUpdateMessage(Guid.Empty, aCarID, "GT3", aSector, anIndex, aTime, eBestType.Overall, "", 1, eSectorTypes.FinishLine, {0.0, 0.0, 0.0, 70.0}, Guid.Empty)
    End Function

    <Fact>
    Public Sub TheReportsHeatMapColoursEachSectorByTheDeltaCarsTimeAgainstTheReferenceCar()
        Dim lMap As New FullTrackMap2 With {
            .FullTrackMapSectorColourMode = eFullTrackMapSectorColourMode.HeatMap,
            .HeatMapModeDelta = eFullTrackMapHeatMapType.Theo,
            .HeatMapModeReference = eFullTrackMapHeatMapType.Theo,
            .HeatMapDeltaCar = "7",
            .HeatMapReferenceCar = "8"}
        lMap.ReceiveUIUpdateMessage(New TrackContourUIUpdateMessage2(RectangleTrack()))
        For Each lCarID In {"7", "8"}
            lMap.ReceiveUIUpdateMessage(New CarUIUpdateMessage(lCarID, Guid.Empty, "GT3", Drawing.Color.Blue, CarUIUpdateMessage.MessageType.Add, "", "", "", False, Guid.Empty, lCarID, BeldeVel.Core.NETStandard.Enums.eDashStyle.Solid, 1))
        Next
        ' Car 7 is faster than car 8 in S1 and slower in S2.
        lMap.ReceiveUIUpdateMessage(BestSector("7", "S1", 0, 30.0))
        lMap.ReceiveUIUpdateMessage(BestSector("7", "S2", 1, 40.0))
        lMap.ReceiveUIUpdateMessage(BestSector("8", "S1", 0, 31.0))
        lMap.ReceiveUIUpdateMessage(BestSector("8", "S2", 1, 39.0))

        Dim lReport = DirectCast(lMap.GetJSONChartItem().Single(), JSONTrackMap)

        Assert.Equal({"S1", "S2"}, lReport.segments.Select(Function(x) x.name))
        Assert.Equal({"#00FF00", "#FF0000"}, lReport.segments.Select(Function(x) x.colour))
    End Sub

    <Fact>
    Public Sub APointTurnedBackFromTheScreenLandsWhereItCameFrom()
        ' A track turned by half a radian and stretched, as the zoom centre is kept in track
        ' coordinates and mapped through whatever transform is current.
        Dim lTransform As New AutoScaleTranslationTransform(-200, 800, -100, 400)
        lTransform.UpdateTransformation(600, 400, Math.Sin(0.5), Math.Cos(0.5), 1.5, 0.8)
        Dim lX As Double = 123.4, lY As Double = -56.7

        lTransform.TransformPoint(lX, lY)
        lTransform.InverseTransformPoint(lX, lY)

        Assert.Equal(123.4, lX, 6)
        Assert.Equal(-56.7, lY, 6)
    End Sub

    ''' <summary>
    ''' The circle track map's renderer places each sector line from the geometry it is given and
    ''' the track's direction: on an anticlockwise track a sector ending a quarter turn round lies
    ''' at the circle's left, not its right.
    ''' </summary>
    <Fact>
    Public Sub TheCircleTrackRendererDrawsASectorLineWhereTheGeometryAndDirectionPutIt()
        Dim lSectors As New List(Of CircleTrackMapSector) From {New CircleTrackMapSector("S1", 1000, Math.PI / 2, Math.PI / 2)}
        Using lPicture As New Drawing.Bitmap(100, 100), lGraphics As Drawing.Graphics = Drawing.Graphics.FromImage(lPicture)
            lGraphics.Clear(Drawing.Color.White)
            Assert.True(New CircleTrackRenderer(lSectors, False).RenderTrack(lGraphics, New CircleGeometry(50, 50, 60), Drawing.Color.Red, Drawing.Brushes.Blue, 8))

            ' The line runs from 10 inside to 10 outside the radius of 30, so at its outer end it
            ' is clear of the circle's pen.
            Assert.Equal(Drawing.Color.Red.ToArgb(), lPicture.GetPixel(12, 50).ToArgb())
            Assert.Equal(Drawing.Color.White.ToArgb(), lPicture.GetPixel(88, 50).ToArgb())
        End Using
    End Sub

End Class
