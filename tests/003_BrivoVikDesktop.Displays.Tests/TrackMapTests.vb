Imports BeldeVel.Core.NETStandard.GeographicLib
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Desktop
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
    Private Shared Function RectangleTrack() As TrackMapDefinition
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

        ' Car 8's point is only a track position, car 7's a GPS fix.
        myDataDistribution.Feed(RaceSession(),
            Competitor("7", "GT3", "Team A", "Porsche"),
            Competitor("8", "GT3", "Team B", "Audi"),
            New CarGpsPointMessage(DateTime.Now, "8", lTrack.Points(5).Latitude, lTrack.Points(5).Longitude, 50, False, False, True, eGpsPointValidity.TrackPosition, Nothing),
            New CarGpsPointMessage(DateTime.Now, "7", lTrack.Points(5).Latitude, lTrack.Points(5).Longitude, 50, False, False, True, eGpsPointValidity.GPS, Nothing))

        myDataDistribution.TickUntil(Function() lMap.ListOfCars.Count = 2 AndAlso lMap.ListOfCars.OfType(Of FullTrackMapCar2).Any(Function(c) c.CarID = "7" AndAlso c.GpsX <> 0))

        Dim lCars = lMap.ListOfCars.OfType(Of FullTrackMapCar2).ToDictionary(Function(c) c.CarID)
        Assert.NotEqual(0.0, lCars("7").GpsX)
        Assert.Equal(0.0, lCars("8").GpsX)
        Assert.Equal(0.0, lCars("8").GpsY)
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

End Class
