Imports BrivoVik.Core
Imports BrivoVik.Desktop
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The full track map's pit queue as the program joins the map to DataDistribution: a pit-in
''' through the feed queue reaches the map as the car status the core sends.
''' </summary>
Public Class TrackMapPitTests
    Implements IDisposable

    Private ReadOnly myForm As New Form With {.ClientSize = New Drawing.Size(300, 300)}
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=False)

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopAndClose(myForm)
    End Sub

    <Fact>
    Public Sub ACarThatEntersThePitsJoinsTheMapsPitQueue()
        Dim lMap As New FullTrackMap2()
        myDataDistribution.ShowRegistered(myForm, lMap)

        myDataDistribution.Feed(RaceSession(), Competitor("7", "GT3", "Team A", "Porsche"), Crossing("7", 100.0, 1, 100.0), New PitInMessage("7", 150.0))

        myDataDistribution.TickUntil(Function() lMap.ListOfCars.OfType(Of BaseTrackMapCar).Any(Function(c) c.CarID = "7" AndAlso c.IsInPits))
        Assert.True(lMap.ListOfCars.OfType(Of BaseTrackMapCar).Single(Function(c) c.CarID = "7").IsInPits)
    End Sub
End Class
