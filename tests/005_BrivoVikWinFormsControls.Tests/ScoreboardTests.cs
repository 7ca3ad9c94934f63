using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using BrivoVik.WinFormsControls.Scoreboards.UserInterfaces;
using GalveZa.Core.Definitions.Communication.Messages;
using Xunit;

// The scoreboards are WinForms controls on one UI thread: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BrivoVik.WinFormsControls.Tests;

/// <summary>
/// 005's scoreboards as the program joins them to 013's DataDistribution: the worksheet and its
/// filter object registered as update controls, fed timing messages through the feed queue and
/// updated by the UI update tick.
/// </summary>
public class ScoreboardTests : IDisposable
{
    // As the program's start makes it: UI update messages not blocked, its UI update timer and
    // scoreboard thread started by the constructor.
    private readonly DataDistribution myDataDistribution = new DataDistribution(false, new List<CarDataItem>(), new Random(), true, false, 0, new RaceProjectionSettingsContainer(), null, false, false);
    private readonly Form myForm = new Form();

    public void Dispose()
    {
        myDataDistribution.StopScoreboardMessageProcessingThread();
        myDataDistribution.StopUIUpdateTimer();
        myForm.Dispose();
    }

    /// <summary>
    /// As the program's InitializeControl: the worksheet's filter object first, then the worksheet.
    /// </summary>
    private void Show(Control aWorksheet)
    {
        myForm.Controls.Add(aWorksheet);
        myForm.Show();
        if (aWorksheet is IFilterableControl filterable)
        {
            myDataDistribution.RegisterIUIUpdateControl(filterable.FilterObject);
        }
        myDataDistribution.RegisterIUIUpdateControl((IUIUpdateControl)aWorksheet);
    }

    private void Feed(params BaseTimingMessage[] aMessages)
    {
        myDataDistribution.TandSMessageReceiver.AddMessagesToQueue(aMessages.ToList());
    }

    /// <summary>
    /// Runs the UI update tick, as the program's timer does, until the condition holds.
    /// </summary>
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

    /// <summary>
    /// Three GT3 cars over three laps: 7 leads lap 1, 3 passes it on lap 2 and 12 on lap 3, so the
    /// race order 3, 12, 7 is neither the order the cars came in nor that of their numbers.
    /// </summary>
    private void FeedThreeLaps()
    {
        Feed(new SessionInfoMessage("R1", "Race 1", eSessionType.eRace, new RMonitorProtocol(), DateTime.Now),
             new ClassInformationMessage("GT3", "GT3"),
             new CompetitorMessage("7", "7", 0, 0, "GT3", "Team A", "Porsche"),
             new CompetitorMessage("12", "12", 0, 0, "GT3", "Team B", "Audi"),
             new CompetitorMessage("3", "3", 0, 0, "GT3", "Team C", "BMW"),
             new HeartbeatMessage(eTrackStatus.Green, -1, 3600, 1),
             new BasicTimeCrossingMessage("7", 100.0, 1, 100.0, false, true),
             new BasicTimeCrossingMessage("3", 101.0, 1, 101.0, false, true),
             new BasicTimeCrossingMessage("12", 102.0, 1, 102.0, false, true),
             new BasicTimeCrossingMessage("3", 94.0, 2, 195.0, false, true),
             new BasicTimeCrossingMessage("7", 95.5, 2, 195.5, false, true),
             new BasicTimeCrossingMessage("12", 95.0, 2, 197.0, false, true),
             new BasicTimeCrossingMessage("3", 95.0, 3, 290.0, false, true),
             new BasicTimeCrossingMessage("12", 94.0, 3, 291.0, false, true),
             new BasicTimeCrossingMessage("7", 96.5, 3, 292.0, false, true));
    }

    private static string[] ShownCars(DataGridView aGrid) =>
        aGrid.Rows.Cast<DataGridViewRow>().Select(r => ((AttackModeScoreboardDataContainer)r.DataBoundItem).CarID).ToArray();

    [Fact]
    public void AScoreboardShowsARowPerCarInRaceOrderAfterAFewLaps()
    {
        var scoreboard = new AttackModeScoreboardUserInterface();
        Show(scoreboard);
        DataGridView grid = scoreboard.Controls.OfType<DataGridView>().Single();

        FeedThreeLaps();
        TickUntil(() => ShownCars(grid).SequenceEqual(new[] { "3", "12", "7" }));

        Assert.Equal(new[] { "3", "12", "7" }, ShownCars(grid));
    }

    [Fact]
    public void AScoreboardOpenedMidRaceIsBroughtUpToTheRaceOrderWhenRegistered()
    {
        FeedThreeLaps();
        TickUntil(() => myDataDistribution.ListOfCars.Count == 3 && myDataDistribution.ListOfCars.All(x => x.NumberOfLapsCompleted == 3));

        var scoreboard = new AttackModeScoreboardUserInterface();
        Show(scoreboard);
        DataGridView grid = scoreboard.Controls.OfType<DataGridView>().Single();
        TickUntil(() => ShownCars(grid).Length == 3);

        Assert.Equal(new[] { "3", "12", "7" }, ShownCars(grid));
    }

    [Fact]
    public void OnlyOverallPositionsOrderTheScoreboard()
    {
        // The hub's messages handed straight to the board and its filter object.
        var scoreboard = new AttackModeScoreboardUserInterface();
        myForm.Controls.Add(scoreboard);
        myForm.Show();
        DataGridView grid = scoreboard.Controls.OfType<DataGridView>().Single();
        void Send(IUIUpdateMessage aMessage)
        {
            scoreboard.FilterObject.ReceiveUIUpdateMessage(aMessage);
            scoreboard.ReceiveUIUpdateMessage(aMessage);
        }
        foreach (string car in new[] { "7", "12" })
        {
            Send(new CarUIUpdateMessage(car, Guid.Empty, "GT3", Color.Red, CarUIUpdateMessage.MessageType.Add, "", "", "", false, Guid.Empty, car, default, 1));
        }

        Send(new PositionUIUpdateMessage("12", Guid.Empty, 1, PositionUIUpdateMessage.PositionType.Overall, PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap));
        Send(new PositionUIUpdateMessage("7", Guid.Empty, 2, PositionUIUpdateMessage.PositionType.Overall, PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap));
        // A class position does not move a car on the overall board.
        Send(new PositionUIUpdateMessage("7", Guid.Empty, 1, PositionUIUpdateMessage.PositionType.Category, PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap));
        TickUntil(() => ShownCars(grid).SequenceEqual(new[] { "12", "7" }));

        Assert.Equal(new[] { "12", "7" }, ShownCars(grid));
        Assert.Equal(new[] { 1.0, 2.0 }, grid.Rows.Cast<DataGridViewRow>().Select(r => ((AttackModeScoreboardDataContainer)r.DataBoundItem).Position.Value));
    }
}
