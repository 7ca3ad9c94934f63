using System.Threading;
using System.Windows.Forms;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using BrivoVik.WinFormsControls.Scoreboards.UserInterfaces;
using GalveZa.Core.Definitions.Communication.Messages;
using Xunit;

namespace BrivoVik.WinFormsControls.Tests;

/// <summary>
/// The class positions 013's DataDistribution works out from the laps reach a 005 scoreboard: the
/// board learns each class's leader from them.
/// </summary>
public class ClassPositionTests : IDisposable
{
    // As the program's start makes it (see ScoreboardTests).
    private readonly DataDistribution myDataDistribution = new DataDistribution(false, new List<CarDataItem>(), new Random(), true, false, 0, new RaceProjectionSettingsContainer(), null, false, false);
    private readonly Form myForm = new Form();

    public void Dispose()
    {
        myDataDistribution.StopScoreboardMessageProcessingThread();
        myDataDistribution.StopUIUpdateTimer();
        myForm.Dispose();
    }

    private void TickUntil(Func<bool> aCondition)
    {
        DateTime deadline = DateTime.Now.AddSeconds(20);
        while (!aCondition() && DateTime.Now < deadline)
        {
            myDataDistribution.UpdateUIControls();
            Application.DoEvents();
            Thread.Sleep(50);
        }
    }

    private static string[] ShownCars(DataGridView aGrid) =>
        aGrid.Rows.Cast<DataGridViewRow>().Select(r => ((AttackModeScoreboardDataContainer)r.DataBoundItem).CarID).OrderBy(x => x).ToArray();

    [Fact]
    public void AnUntickedClassStillShowsItsLeaderByTheClassPositionsOfTheFeed()
    {
        var scoreboard = new AttackModeScoreboardUserInterface();
        myForm.Controls.Add(scoreboard);
        myForm.Show();
        myDataDistribution.RegisterIUIUpdateControl(scoreboard.FilterObject);
        myDataDistribution.RegisterIUIUpdateControl((IUIUpdateControl)scoreboard);
        DataGridView grid = scoreboard.Controls.OfType<DataGridView>().Single();

        // LMP2: 1 leads the class on lap 1, 5 passes it on lap 2. GT3: 7 ahead of 12.
        myDataDistribution.TandSMessageReceiver.AddMessagesToQueue(new List<BaseTimingMessage>
        {
            new SessionInfoMessage("R1", "Race 1", eSessionType.eRace, new RMonitorProtocol(), DateTime.Now),
            new ClassInformationMessage("LMP2", "LMP2"),
            new ClassInformationMessage("GT3", "GT3"),
            new CompetitorMessage("1", "1", 0, 0, "LMP2", "Team A", "Oreca"),
            new CompetitorMessage("5", "5", 0, 0, "LMP2", "Team B", "Oreca"),
            new CompetitorMessage("7", "7", 0, 0, "GT3", "Team C", "Porsche"),
            new CompetitorMessage("12", "12", 0, 0, "GT3", "Team D", "Audi"),
            new HeartbeatMessage(eTrackStatus.Green, -1, 3600, 1),
            new BasicTimeCrossingMessage("1", 90.0, 1, 90.0, false, true),
            new BasicTimeCrossingMessage("5", 91.0, 1, 91.0, false, true),
            new BasicTimeCrossingMessage("7", 100.0, 1, 100.0, false, true),
            new BasicTimeCrossingMessage("12", 101.0, 1, 101.0, false, true),
            new BasicTimeCrossingMessage("5", 87.0, 2, 178.0, false, true),
            new BasicTimeCrossingMessage("1", 89.0, 2, 179.0, false, true),
            new BasicTimeCrossingMessage("7", 98.0, 2, 198.0, false, true),
            new BasicTimeCrossingMessage("12", 98.0, 2, 199.0, false, true),
        });
        TickUntil(() => ShownCars(grid).Length == 4 && myDataDistribution.ListOfCars.All(x => x.NumberOfLapsCompleted == 2));

        scoreboard.FilterObject.ListOfCategories.Remove("LMP2");
        scoreboard.FilterObject.ClassesToShowLeader.Add("LMP2");
        scoreboard.FilterObject.RaiseFilterChanged(eFilterObjectUpdateSource.Code);
        TickUntil(() => ShownCars(grid).SequenceEqual(new[] { "12", "5", "7" }));

        Assert.Equal(new[] { "12", "5", "7" }, ShownCars(grid));
    }
}
