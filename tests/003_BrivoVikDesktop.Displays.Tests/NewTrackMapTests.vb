Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Desktop
Imports Xunit

''' <summary>
''' A full track map as a user opens it, its sliders left as they come.
''' </summary>
Public Class NewTrackMapTests
    Implements IDisposable

    Private ReadOnly myForm As New Form With {.ClientSize = New Drawing.Size(300, 300)}
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=False)

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopAndClose(myForm)
    End Sub

    <Fact>
    Public Sub ANewFullTrackMapDrawsACarAtItsGpsPosition()
        Dim lMap As New FullTrackMap2 With {.CarPositionMode = eFullTrackMapCarPositionMode.GPS}
        myDataDistribution.ShowRegistered(myForm, lMap, lMap.FilterObject)
        Dim lTrack = TrackMapTests.RectangleTrack()
        myDataDistribution.SendUIUpdateMessage(New TrackContourUIUpdateMessage2(lTrack))
        myDataDistribution.Feed(RaceSession(), Competitor("7", "GT3", "Team A", "Porsche"), Crossing("7", 60.0, 1, 60.0),
            New CarGpsPointMessage(DateTime.Now, "7", lTrack.Points(13).Latitude, lTrack.Points(13).Longitude, 50, False, False, True, eGpsPointValidity.GPS Or eGpsPointValidity.All, Nothing))
        Dim lCar As FullTrackMapCar2 = Nothing
        myDataDistribution.TickUntil(Function()
                                         lCar = lMap.ListOfCars.OfType(Of FullTrackMapCar2).FirstOrDefault(Function(c) c.CarID = "7")
                                         Return lCar IsNot Nothing AndAlso lCar.GpsX <> 0 AndAlso lCar.X > 0 AndAlso lCar.IsVisible
                                     End Function)

        ' The car's marker, in a colour of its own, fills the square from its place to its place
        ' plus its width (14 at half size); the contour is white on black.
        Using lPicture As New Drawing.Bitmap(lMap.Width, lMap.Height)
            lMap.DrawToBitmap(lPicture, New Drawing.Rectangle(0, 0, lMap.Width, lMap.Height))
            Dim lColoured = Enumerable.Range(0, 14).Sum(Function(x) Enumerable.Range(0, 14).Select(Function(y) lPicture.GetPixel(CInt(lCar.X) + x, CInt(lCar.Y) + y)).Count(Function(c) c.R <> c.G OrElse c.G <> c.B))
            Assert.True(lColoured > 50, $"{lColoured} coloured pixels")
        End Using
    End Sub
End Class
