Imports BrivoVik.Core
Imports Xunit

''' <summary>
''' The driving-time rules of long races: what a driver has driven in the final six hours.
''' </summary>
Public Class DrivingTimeTests

    <Fact>
    Public Sub AStintThatRunsToTheSessionEndCountsInTheFinalSixHourWindow()
        ' A 24 h race: the window is 64800 to 86400, the driver's stint runs from 70000 to the end.
        Dim lStint As New Stint(1, 0, 70000, Nothing, Nothing, "7", Guid.NewGuid(), New List(Of SectorTimeInfo), New List(Of SectorTimeInfo), New StatisticsSettingsContainer)
        lStint.DriverID = "D1"
        lStint.UpdateStintEndTime(86400)

        Assert.Equal(16400.0, DrivingTimeCalculations.GetDrivingTimeInSixHourWindow(New List(Of IStint) From {lStint}, "D1", 64800, True))
    End Sub
End Class
