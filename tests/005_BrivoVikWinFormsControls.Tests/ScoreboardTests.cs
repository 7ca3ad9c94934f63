using System.Drawing;
using System.Windows.Forms;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using BrivoVik.WinFormsControls.Scoreboards.UserInterfaces;
using GalveZa.Core.Definitions.Communication.Messages;
using Xunit;
using static BrivoVik.WinFormsControls.Tests.LiveDataDistribution;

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
    private readonly DataDistribution myDataDistribution = LiveDataDistribution.Start();
    private readonly Form myForm = new Form();

    public void Dispose() => myDataDistribution.StopAndClose(myForm);

    /// <summary>
    /// Three GT3 cars over three laps: 7 leads lap 1, 3 passes it on lap 2 and 12 on lap 3, so the
    /// race order 3, 12, 7 is neither the order the cars came in nor that of their numbers.
    /// </summary>
    private void FeedThreeLaps()
    {
        myDataDistribution.Feed(RaceSession(),
             new ClassInformationMessage("GT3", "GT3"),
             Competitor("7", "GT3", "Team A", "Porsche"),
             Competitor("12", "GT3", "Team B", "Audi"),
             Competitor("3", "GT3", "Team C", "BMW"),
             new HeartbeatMessage(eTrackStatus.Green, -1, 3600, 1),
             Crossing("7", 100.0, 1, 100.0),
             Crossing("3", 101.0, 1, 101.0),
             Crossing("12", 102.0, 1, 102.0),
             Crossing("3", 94.0, 2, 195.0),
             Crossing("7", 95.5, 2, 195.5),
             Crossing("12", 95.0, 2, 197.0),
             Crossing("3", 95.0, 3, 290.0),
             Crossing("12", 94.0, 3, 291.0),
             Crossing("7", 96.5, 3, 292.0));
    }

    private static string[] ShownCars(DataGridView aGrid) =>
        aGrid.Rows.Cast<DataGridViewRow>().Select(r => ((AttackModeScoreboardDataContainer)r.DataBoundItem).CarID).ToArray();

    [Fact]
    public void AScoreboardShowsARowPerCarInRaceOrderAfterAFewLaps()
    {
        var scoreboard = new AttackModeScoreboardUserInterface();
        myDataDistribution.ShowRegistered(myForm, scoreboard);
        DataGridView grid = scoreboard.Controls.OfType<DataGridView>().Single();

        FeedThreeLaps();
        myDataDistribution.TickUntil(() => ShownCars(grid).SequenceEqual(new[] { "3", "12", "7" }));

        Assert.Equal(new[] { "3", "12", "7" }, ShownCars(grid));
    }

    [Fact]
    public void AScoreboardOpenedMidRaceIsBroughtUpToTheRaceOrderWhenRegistered()
    {
        FeedThreeLaps();
        myDataDistribution.TickUntil(() => myDataDistribution.ListOfCars.Count == 3 && myDataDistribution.ListOfCars.ToArray().All(x => x.NumberOfLapsCompleted == 3));

        var scoreboard = new AttackModeScoreboardUserInterface();
        myDataDistribution.ShowRegistered(myForm, scoreboard);
        DataGridView grid = scoreboard.Controls.OfType<DataGridView>().Single();
        myDataDistribution.TickUntil(() => ShownCars(grid).Length == 3);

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
        myDataDistribution.TickUntil(() => ShownCars(grid).SequenceEqual(new[] { "12", "7" }));

        Assert.Equal(new[] { "12", "7" }, ShownCars(grid));
        Assert.Equal(new[] { 1.0, 2.0 }, grid.Rows.Cast<DataGridViewRow>().Select(r => ((AttackModeScoreboardDataContainer)r.DataBoundItem).Position.Value));
    }
}
