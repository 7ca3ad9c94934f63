/*
 * Exercises ReportUIInterface's alias tree, in which each alias holds values at a level and names
 * its parent aliases together with their values. MakeTree builds a session, car and driver chain.
 * The tests query parent-child links, check that duplicates are refused and that parent arrays
 * must match in length, and check that level -1 only records values.
 */
using BeldeVel.ReportGeneration.MathChannels;
using Xunit;

namespace BeldeVel.ReportGeneration.Tests;

public class ReportUIInterfaceTests
{
    // session S1 (level 0) > car 12 (level 1) > driver D1 (level 2)
    private static ReportUIInterface MakeTree()
    {
        var ui = new ReportUIInterface();
        // A root at level 0 takes no parents; each deeper entry lists every ancestor alias, with
        // one value array per alias in the same order.
        Assert.True(ui.AddAtLevel("mainSession", new[] { "S1" }, null, null, 0));
        Assert.True(ui.AddAtLevel("mainCars", new[] { "12" }, new[] { "mainSession" }, new List<string[]> { new[] { "S1" } }, 1));
        Assert.True(ui.AddAtLevel("mainCars_Driver", new[] { "D1" }, new[] { "mainSession", "mainCars" }, new List<string[]> { new[] { "S1" }, new[] { "12" } }, 2));
        return ui;
    }

    [Fact]
    public void AliasTreeAnswersWhichValuesLieBelowWhich()
    {
        var ui = MakeTree();

        Assert.True(ui.IsChildOfValue("mainSession", "mainCars", new[] { "S1" }, new[] { "12" }, 0, 1));
        Assert.True(ui.IsChildOfValue("mainSession", "mainCars_Driver", new[] { "S1" }, new[] { "D1" }, 0, 2));
        // An alias that was never added is not a child, even when its values match.
        Assert.False(ui.IsChildOfValue("mainSession", "specificCars_Driver", new[] { "S1" }, new[] { "D1" }, 0, 2));
        // A value that was never recorded under the child alias is not a child either.
        Assert.False(ui.IsChildOfValue("mainSession", "mainCars", new[] { "S1" }, new[] { "99" }, 0, 1));
        Assert.Equal(new[] { "12" }, ui.GetAllValuesForAGivenAlias("mainCars").Single());
        Assert.Equal(new List<string> { "mainCars" }, ui.GetAllAliasesOfGivenLevelFromList(new List<string> { "mainSession", "mainCars", "unknown" }, 1));
    }

    [Fact]
    public void RepeatedRootsAndChildrenAreNotAddedTwice()
    {
        var ui = MakeTree();

        Assert.False(ui.AddAtLevel("mainSession", new[] { "S1" }, null, null, 0));
        Assert.False(ui.AddAtLevel("mainCars", new[] { "12" }, new[] { "mainSession" }, new List<string[]> { new[] { "S1" } }, 1));
        Assert.Single(ui.GetAllValuesForAGivenAlias("mainCars"));
    }

    [Fact]
    public void ParentAliasesAndValuesMustHaveTheSameLength()
    {
        var ui = MakeTree();

        // Two parent aliases with only one value array throw an exception instead of returning
        // false.
        Assert.Throws<InvalidOperationException>(() => ui.AddAtLevel("mainCars", new[] { "14" }, new[] { "mainSession", "mainCars" }, new List<string[]> { new[] { "S1" } }, 1));
    }

    [Fact]
    public void LevelMinusOneOnlyRecordsTheAlias()
    {
        var ui = MakeTree();

        Assert.True(ui.AddAtLevel("BestX3", new[] { "5" }, null, null, -1));
        Assert.True(ui.AddAtLevel("BestX3", new[] { "10" }, null, null, -1));
        // Level -1 still refuses a value already recorded for the alias, and an unknown alias
        // gives null rather than an empty list.
        Assert.False(ui.AddAtLevel("BestX3", new[] { "10" }, null, null, -1));
        Assert.Equal(2, ui.GetAllValuesForAGivenAlias("BestX3").Count);
        Assert.Null(ui.GetAllValuesForAGivenAlias("unknown"));
    }
}
