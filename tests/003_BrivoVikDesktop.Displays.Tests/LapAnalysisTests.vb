Imports System.Threading
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The lap analysis scoreboard as the program joins it: registered with DataDistribution and fed by
''' timing messages through the feed queue.
''' </summary>
Public Class LapAnalysisTests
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
    Public Sub TheLapAnalysisScoreboardGivesEachCarOfTheFeedItsRow()
        Dim lScoreboard As New LapAnalysisScoreboard()
        myForm.Controls.Add(lScoreboard)
        myForm.Show()
        ' The display and its filter, as the main window registers them.
        myDataDistribution.RegisterIUIUpdateControl(lScoreboard.FilterObject)
        myDataDistribution.RegisterIUIUpdateControl(lScoreboard)
        Dim lGrid As DataGridView = lScoreboard.Controls.OfType(Of DataGridView).Single()
        Dim lCarRows = Function() lGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(x) DirectCast(x.DataBoundItem, LapAnalysisScoreboardDataContainer)).
                                  Where(Function(x) x.SortCategory = LapAnalysisScoreboardDataContainer.LapAnalysisScoreboardCategory.LapContainer).
                                  Select(Function(x) x.CarID).OrderBy(Function(x) x).ToArray()

        myDataDistribution.TandSMessageReceiver.AddMessagesToQueue(New List(Of BaseTimingMessage) From {
            New SessionInfoMessage("R1", "Race 1", eSessionType.eRace, New RMonitorProtocol(), DateTime.Now),
            New ClassInformationMessage("GT3", "GT3"),
            New CompetitorMessage("1", "1", 0, 0, "GT3", "Team A", "Porsche"),
            New CompetitorMessage("2", "2", 0, 0, "GT3", "Team B", "Audi")})

        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until lCarRows().Length = 2 OrElse DateTime.Now > lDeadline
            myDataDistribution.UpdateUIControls()
            Application.DoEvents()
            Thread.Sleep(50)
        Loop

        Assert.Equal({"1", "2"}, lCarRows())
    End Sub

End Class
