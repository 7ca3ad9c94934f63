/*
 * Exercises the strategy planner overview for one car, "7", with a 4 h race, one tyre spec and one
 * engine map. A strategy is generated either by clicking through the worksheet and scenario ribbon
 * bars or by calling the overview directly. Its stints are then checked to span the race. Adding a
 * projected yellow period changes the selected strategy's result, and a scenario saved to XML
 * loads back with the same stints, laps and track status plan.
 */
using System.Linq;
using System.Xml;
using BeldeVel.StrategySimulation;
using BrivoVik.StrategySimulation.Parameters;
using BrivoVik.StrategySimulation.Planner;
using Xunit;

namespace BrivoVik.StrategySimulation.Tests;

public class PlannerOverviewTests
{
    private static StrategyToolsParameters MakeParameters()
    {
        var parameters = new StrategyToolsParameters();
        var car7 = new StrategyToolsParameterSet { Name = "7", RaceDurationHours = 4 };
        car7.TyreSpecsBindable.Add(new TyreSpecParameters { Name = "Soft" });
        car7.EngineMapsBindable.Add(new EngineMapParameters { Name = "Race" });
        parameters.StrategyToolsParameterSets.Add(car7);
        return parameters;
    }

    private static StrategyPlannerOptions MakeOptions() => new(MakeParameters());

    /// <summary>
    /// Finds the ribbon item by its text. Single throws if no item or more than one carries that
    /// text, and PerformClick runs the button's click as a user would.
    /// </summary>
    private static void Click(DevComponents.DotNetBar.RibbonBar bar, string text) =>
        ((DevComponents.DotNetBar.ButtonItem)bar.Items.Cast<DevComponents.DotNetBar.BaseItem>().Single(i => i.Text == text)).PerformClick();

    [Fact]
    public void AScenarioOfTheWorksheetGeneratesAStrategyFromItsBar()
    {
        var worksheet = new StrategyPlannerWorksheetControl(MakeParameters());
        Click(worksheet.GetRibbonBar()[0], "Add Scenario");
        // Add Scenario puts the new scenario control inside the worksheet's only tab control.
        var scenario = worksheet.Controls.OfType<DevComponents.DotNetBar.TabControl>().Single().Controls.OfType<StrategyPlannerControl>().Single();

        Click(scenario.RibbonBar, "Generate Strategy");

        var strategy = scenario.Overview.SelectedStrategy;
        Assert.Equal("7", strategy.CarID);
        Assert.True(strategy.Stints.Count >= 2);
        // The last stint must reach the race end, which is 4 × 3600 = 14400 s.
        Assert.True(strategy.Stints.Last().EndTime >= 4 * 3600);
    }

    [Fact]
    public void OverviewGeneratesAStrategyForTheCarThroughTheSimulator()
    {
        var scenario = new StrategyPlannerControl(MakeOptions(), 4);

        scenario.Overview.GenerateStrategy();

        var strategy = scenario.Overview.SelectedStrategy;
        Assert.Equal("7", strategy.CarID);
        Assert.True(strategy.Stints.Count >= 2);
        Assert.All(strategy.Stints, s => Assert.NotNull(s.Result));
        Assert.Equal(0, strategy.Stints[0].StartTime, 6);
        Assert.True(strategy.Stints.Last().EndTime >= 4 * 3600);
        // The strategy's lap count must equal the sum of its stints' laps.
        Assert.Equal(strategy.Stints.Sum(s => s.NumberOfLaps), strategy.NumberOfLaps);
    }

    [Fact]
    public void ProjectedFullCourseYellowCostsTheStrategyLaps()
    {
        var options = MakeOptions();
        var scenario = new StrategyPlannerControl(options, 4);
        scenario.Overview.GenerateStrategy();
        int greenLaps = scenario.Overview.SelectedStrategy.NumberOfLaps;

        // Adding the plan updates the selected strategy, so NumberOfLaps is read again afterwards
        // and must fall below the green-flag count.
        scenario.Overview.AddTrackStatusPlan(new StrategyPlannerProjectedFcyPeriod(System.Guid.NewGuid(), 1800, 1800, options));

        Assert.True(scenario.Overview.SelectedStrategy.NumberOfLaps < greenLaps);
    }

    [Fact]
    public void ProjectedVscIsSimulatedAsAVscNotAsAFullCourseYellow()
    {
        var options = MakeOptions();
        var fcy = new StrategyPlannerControl(options, 4);
        fcy.Overview.GenerateStrategy();
        fcy.Overview.AddTrackStatusPlan(new StrategyPlannerProjectedFcyPeriod(System.Guid.NewGuid(), 1800, 1800, options));
        var vsc = new StrategyPlannerControl(options, 4);
        vsc.Overview.GenerateStrategy();

        // Both scenarios share the options and get a period with the same arguments, differing
        // only in its type. Unequal lap counts therefore show that the VSC is not simulated as a
        // full course yellow.
        vsc.Overview.AddTrackStatusPlan(new StrategyPlannerProjectedVscPeriod(System.Guid.NewGuid(), 1800, 1800, options));

        Assert.NotEqual(fcy.Overview.SelectedStrategy.NumberOfLaps, vsc.Overview.SelectedStrategy.NumberOfLaps);
    }

    [Fact]
    public void SavedScenarioLoadsBackWithItsStrategyStintsAndTrackStatusPlan()
    {
        var options = MakeOptions();
        var scenario = new StrategyPlannerControl(options, 4) { StrategyName = "Dry" };
        scenario.Overview.GenerateStrategy();
        scenario.Overview.AddTrackStatusPlan(new StrategyPlannerProjectedFcyPeriod(System.Guid.NewGuid(), 1800, 1800, options));
        var doc = new XmlDocument();
        var element = doc.CreateElement("Scenario");
        doc.AppendChild(element);
        // The element is attached to the document before SaveToXML writes into it, and the same
        // element is then read by a fresh control.
        scenario.SaveToXML(element);

        var loaded = new StrategyPlannerControl(options, 4);
        loaded.LoadFromXML(element);

        Assert.Equal("Dry", loaded.StrategyName);
        // The loaded overview owns exactly one strategy, and it belongs to car 7.
        var strategy = Assert.Single(loaded.Overview.ElementOwners);
        Assert.Equal("7", strategy.CarID);
        Assert.Equal(scenario.Overview.SelectedStrategy.Stints.Count, strategy.Stints.Count);
        Assert.IsType<StrategyPlannerProjectedFcyPeriod>(Assert.Single(loaded.Overview.ListOfTrackStatusRecords));
        Assert.Equal(scenario.Overview.SelectedStrategy.NumberOfLaps, strategy.NumberOfLaps);
    }
}
