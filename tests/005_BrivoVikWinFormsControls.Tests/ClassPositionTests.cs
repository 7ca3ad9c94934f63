using System.Windows.Forms;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.WinFormsControls.Filtering;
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

    private static string[] ShownCars(DataGridView aGrid) =>
        aGrid.Rows.Cast<DataGridViewRow>().Select(r => ((AttackModeScoreboardDataContainer)r.DataBoundItem).CarID).OrderBy(x => x).ToArray();

    [Fact]
    public void AnUntickedClassStillShowsItsLeaderByTheClassPositionsOfTheFeed()
    {
        var scoreboard = new AttackModeScoreboardUserInterface();
        myDataDistribution.ShowRegistered(myForm, scoreboard);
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
        myDataDistribution.TickUntil(() => ShownCars(grid).Length == 4 && myDataDistribution.ListOfCars.All(x => x.NumberOfLapsCompleted == 2));

        scoreboard.FilterObject.ListOfCategories.Remove("LMP2");
        scoreboard.FilterObject.ClassesToShowLeader.Add("LMP2");
        scoreboard.FilterObject.RaiseFilterChanged(eFilterObjectUpdateSource.Code);
        myDataDistribution.TickUntil(() => ShownCars(grid).SequenceEqual(new[] { "12", "5", "7" }));

        Assert.Equal(new[] { "12", "5", "7" }, ShownCars(grid));
    }
}
