/*
 * Runs a live DataDistribution with a scoreboard registered on it and checks which cars it shows
 * once class positions are known. Separately, it drives a manufacturers championship board with
 * hand-made UI messages. The first test feeds timing messages and ticks until the grid settles.
 * The second needs no distribution and calls ReceiveUIUpdateMessage directly. xUnit makes a new
 * instance for each test, so each test gets its own distribution and form, stopped and disposed in
 * Dispose.
 */
using System.Drawing;
using System.Windows.Forms;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardControls;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using BrivoVik.WinFormsControls.Scoreboards.UserInterfaces;
using GalveZa.Core.Definitions.Communication.Messages;
using Xunit;
using static BrivoVik.WinFormsControls.Tests.LiveDataDistribution;

namespace BrivoVik.WinFormsControls.Tests;

/// <summary>
/// The class positions 013's DataDistribution works out from the laps reach a 005 scoreboard: the
/// board learns each class's leader from them.
/// </summary>
public class ClassPositionTests : IDisposable
{
    private readonly DataDistribution myDataDistribution = LiveDataDistribution.Start();
    private readonly Form myForm = new Form();

    public void Dispose() => myDataDistribution.StopAndClose(myForm);

    /// <summary>
    /// Car ids are sorted as strings, so "12" comes before "5" and "7"; the expected arrays below
    /// use that order.
    /// </summary>
    private static string[] ShownCars(DataGridView aGrid) =>
        aGrid.Rows.Cast<DataGridViewRow>().Select(r => ((AttackModeScoreboardDataContainer)r.DataBoundItem).CarID).OrderBy(x => x).ToArray();

    [Fact]
    public void AnUntickedClassStillShowsItsLeaderByTheClassPositionsOfTheFeed()
    {
        var scoreboard = new AttackModeScoreboardUserInterface();
        myDataDistribution.ShowRegistered(myForm, scoreboard);
        // Single fails unless the board holds exactly one DataGridView.
        DataGridView grid = scoreboard.Controls.OfType<DataGridView>().Single();

        // LMP2: 1 leads the class on lap 1, 5 passes it on lap 2. GT3: 7 ahead of 12.
        myDataDistribution.Feed(RaceSession(),
            new ClassInformationMessage("LMP2", "LMP2"),
            new ClassInformationMessage("GT3", "GT3"),
            Competitor("1", "LMP2", "Team A", "Oreca"),
            Competitor("5", "LMP2", "Team B", "Oreca"),
            Competitor("7", "GT3", "Team C", "Porsche"),
            Competitor("12", "GT3", "Team D", "Audi"),
            new HeartbeatMessage(eTrackStatus.Green, -1, 3600, 1),
            Crossing("1", 90.0, 1, 90.0),
            Crossing("5", 91.0, 1, 91.0),
            Crossing("7", 100.0, 1, 100.0),
            Crossing("12", 101.0, 1, 101.0),
            Crossing("5", 87.0, 2, 178.0),
            Crossing("1", 89.0, 2, 179.0),
            Crossing("7", 98.0, 2, 198.0),
            Crossing("12", 98.0, 2, 199.0));
        // Waiting until every car has completed two laps makes the lap-2 class positions the ones
        // in force before the filter changes. TickUntil gives up silently after 20 seconds, so a
        // feed that never settles fails only at the final assert.
        myDataDistribution.TickUntil(() => ShownCars(grid).Length == 4 && myDataDistribution.ListOfCars.ToArray().All(x => x.NumberOfLapsCompleted == 2));

        // LMP2 is unticked but listed for its leader. By total time, 178 against 179, car 5 leads
        // LMP2 after lap 2, so it should be the only LMP2 car left, beside GT3's 7 and 12.
        scoreboard.FilterObject.ListOfCategories.Remove("LMP2");
        scoreboard.FilterObject.ClassesToShowLeader.Add("LMP2");
        scoreboard.FilterObject.RaiseFilterChanged(eFilterObjectUpdateSource.Code);
        // As above, this wait ends silently on timeout, and the assert that follows reports any
        // mismatch.
        myDataDistribution.TickUntil(() => ShownCars(grid).SequenceEqual(new[] { "12", "5", "7" }));

        Assert.Equal(new[] { "12", "5", "7" }, ShownCars(grid));
    }

    [Fact]
    public void TheManufacturersChampionshipScoresByClassPosition()
    {
        var board = new ManufacturersChampionshipScoreboardControl();
        // Only the board's grid is placed on the form, which is then shown.
        myForm.Controls.Add(board.ScoreboardDGV);
        myForm.Show();
        // The points table gives 35 for first place and 32 for second.
        board.ReceiveUIUpdateMessage(new ChampionshipParametersUIUpdateMessage(Guid.Empty, Guid.Empty, false, new Dictionary<int, double> { { 1, 35 }, { 2, 32 } }));
        board.ReceiveUIUpdateMessage(new CarUIUpdateMessage("1", Guid.Empty, "GTD", Color.Red, CarUIUpdateMessage.MessageType.Add, "", "Porsche", "", false, Guid.Empty, "1", default, 1));
        board.ReceiveUIUpdateMessage(new CarUIUpdateMessage("2", Guid.Empty, "GTD", Color.Red, CarUIUpdateMessage.MessageType.Add, "", "BMW", "", false, Guid.Empty, "2", default, 1));

        // 1 is ahead overall, 2 leads the class.
        board.ReceiveUIUpdateMessage(new PositionUIUpdateMessage("1", Guid.Empty, 5, PositionUIUpdateMessage.PositionType.Overall, PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap));
        board.ReceiveUIUpdateMessage(new PositionUIUpdateMessage("2", Guid.Empty, 6, PositionUIUpdateMessage.PositionType.Overall, PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap));
        // Class positions arrive after the overall ones and reverse their order. Car 2 (BMW) is
        // first in GTD and car 1 (Porsche) second, although car 1 is ahead overall, 5 against 6.
        board.ReceiveUIUpdateMessage(new PositionUIUpdateMessage("2", Guid.Empty, 1, PositionUIUpdateMessage.PositionType.Category, PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap));
        board.ReceiveUIUpdateMessage(new PositionUIUpdateMessage("1", Guid.Empty, 2, PositionUIUpdateMessage.PositionType.Category, PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap));

        // ToDictionary keys on the manufacturer, so it fails unless Porsche and BMW each have
        // exactly one row.
        var points = board.ScoreboardDGV.Rows.Cast<DataGridViewRow>().Select(r => (ManufacturersChampionshipDataContainer)r.DataBoundItem).ToDictionary(x => x.Manufacturer, x => x.PointsThisRace);
        Assert.Equal(35.0, points["BMW"]);
        Assert.Equal(32.0, points["Porsche"]);
    }
}
