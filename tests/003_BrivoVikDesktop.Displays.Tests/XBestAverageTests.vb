Imports System.Threading
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The X-best lap average the race model works out for each driver, as it reaches the driver
''' scoreboard through DataDistribution.
''' </summary>
Public Class XBestAverageTests
    Implements IDisposable

    Private ReadOnly myDataDistribution As DataDistribution
    Private ReadOnly myForm As New Form()

    Public Sub New()
        UserOptions.Initialize(UserOptions.UserOptionsMode.Server)
        myDataDistribution = New DataDistribution(False, New List(Of CarDataItem), New Random(), False, False, 0, New RaceProjectionSettingsContainer(), Nothing, False, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopUIUpdateTimer()
        myDataDistribution.StopScoreboardMessageProcessingThread()
        myForm.Dispose()
    End Sub

    <Fact>
    Public Sub TheDriverScoreboardShowsEachDriversXBestLapAverageFromTheFeed()
        Dim lScoreboard As New DriverScoreboard()
        lScoreboard.Dock = DockStyle.Fill
        myForm.Controls.Add(lScoreboard)
        myForm.Show()
        myDataDistribution.RegisterIUIUpdateControl(lScoreboard.FilterObject)
        myDataDistribution.RegisterIUIUpdateControl(lScoreboard)
        Dim lGrid As DataGridView = lScoreboard.Controls.OfType(Of DataGridView).Single()
        Dim lAverage = Function(aDriverID As String) lGrid.Rows.Cast(Of DataGridViewRow).Select(Function(x) DirectCast(x.DataBoundItem, FullDriverScoreboardDataContainer)).
                                                     Where(Function(x) x.DriverID = aDriverID).Select(Function(x) x.XBestLapsAverage.Value).FirstOrDefault()

        ' X set to 3 as the options do it; Alpha drives three laps in car 1.
        myDataDistribution.UpdateXBestNumberOfLaps(3)
        myDataDistribution.TandSMessageReceiver.AddMessagesToQueue(New List(Of BaseTimingMessage) From {
            New SessionInfoMessage("R1", "Race 1", eSessionType.eRace, New RMonitorProtocol(), DateTime.Now),
            New ClassInformationMessage("GT3", "GT3"),
            New CompetitorMessage("1", "1", 0, 0, "GT3", "Team A", "Porsche"),
            New DriverMessage("Anna", "Alpha", "1", True),
            New HeartbeatMessage(eTrackStatus.Green, -1, 3600, 1),
            New BasicTimeCrossingMessage("1", 100.0, 1, 100.0, False, True),
            New BasicTimeCrossingMessage("1", 95.0, 2, 195.0, False, True),
            New BasicTimeCrossingMessage("1", 96.0, 3, 291.0, False, True)})

        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until Math.Abs(lAverage("Alpha") - 97.0) < 0.001 OrElse DateTime.Now > lDeadline
            myDataDistribution.UpdateUIControls()
            Application.DoEvents()
            Thread.Sleep(50)
        Loop

        Assert.Equal(97.0, lAverage("Alpha"), 3)
    End Sub

End Class
