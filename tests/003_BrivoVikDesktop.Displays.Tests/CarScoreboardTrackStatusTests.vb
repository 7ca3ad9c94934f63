Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Desktop
Imports BrivoVik.WinFormsControls.Scoreboards
Imports Xunit

''' <summary>
''' The car scoreboard's "Track ST" column names each lap's track status by the state's own name,
''' whichever of its names the feed set.
''' </summary>
Public Class CarScoreboardTrackStatusTests

    <Fact>
    Public Sub ALapUnderARedFlagOrFullCourseYellowShowsThatStatesName()
        ' The options as the program's start sets them up.
        UserOptions.Initialize(UserOptions.UserOptionsMode.Server)
        Using lForm As New Form()
            Dim lCarScoreboard As New CarScoreboard3("1")
            lForm.Controls.Add(lCarScoreboard)
            Dim lLapGrid = lCarScoreboard.Controls.Find("pan_AllLaps", True).Single().Controls.OfType(Of CarScoreboardDGV)().Single()
            ' F1 SignalR sets RedFlag, TSL sets FCY.
            lCarScoreboard.ReceiveUIUpdateMessage(New BulkRefreshDataUIUpdateMessage(lCarScoreboard.ControlID, New List(Of IUIUpdateMessage) From {
                New LapUIUpdateMessage("1", Guid.Empty, Guid.NewGuid(), Guid.Empty, 1, 100.0, "Alpha", eTrackStatus.RedFlag, 100, False, False, 1, 1, True, 0, False, False, 36100, 1, 1),
                New LapUIUpdateMessage("1", Guid.Empty, Guid.NewGuid(), Guid.Empty, 2, 95.0, "Alpha", eTrackStatus.FCY, 195, False, False, 1, 1, True, 0, False, False, 36195, 1, 2)},
                eBulkMessageSource.DatabaseInitialization))

            Dim lFlags = lLapGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(x) DirectCast(x.DataBoundItem, CarScoreboardDataContainer)).
                Where(Function(x) x.Laptime.Value < Double.MaxValue).Select(Function(x) x.FlagType).ToArray()
            Assert.Equal({"Red", "FullCourseYellow"}, lFlags)
        End Using
    End Sub

End Class
