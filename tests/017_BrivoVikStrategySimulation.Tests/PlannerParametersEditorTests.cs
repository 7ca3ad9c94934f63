/*
 * Drives the strategy planner's parameter editor through its controls. The editor is shown by
 * clicking Edit Parameters and answered from an Application.Idle handler. That handler runs an
 * action on each visible editor and then closes it. Using this, the tests add a tyre spec and an
 * engine map before generating a strategy, reopen the editor without changes, or remove a tyre in
 * a second editor and check the set's own list.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using BrivoVik.StrategySimulation.Parameters;
using BrivoVik.StrategySimulation.Planner;
using Xunit;

// The planner's controls and dialogs run on one thread at a time (Mono's Windows Forms).
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BrivoVik.StrategySimulation.Tests;

public class PlannerParametersEditorTests
{
    private static void Click(DevComponents.DotNetBar.RibbonBar bar, string text) =>
        ((DevComponents.DotNetBar.ButtonItem)bar.Items.Cast<DevComponents.DotNetBar.BaseItem>().Single(i => i.Text == text)).PerformClick();

    /// <summary>
    /// Searches the whole control tree under parent: direct children of type T first, then the same
    /// search inside every child, so nested controls are found at any depth.
    /// </summary>
    private static T[] All<T>(Control parent) where T : Control =>
        parent.Controls.OfType<T>().Concat(parent.Controls.Cast<Control>().SelectMany(All<T>)).ToArray();

    /// <summary>The planner of a user's start: the set "ALL" as the program makes it, a race of 2 h and one scenario.</summary>
    private static (StrategyPlannerWorksheetControl, StrategyPlannerControl, StrategyToolsParameterSet) OpenPlanner()
    {
        var parameters = new StrategyToolsParameters();
        // Only the shared set "ALL" exists, with a 2 h race, and All finds the single scenario
        // wherever the worksheet nests it.
        var all = new StrategyToolsParameterSet { Name = "ALL", RaceDurationHours = 2 };
        parameters.StrategyToolsParameterSets.Add(all);
        var worksheet = new StrategyPlannerWorksheetControl(parameters);
        Click(worksheet.GetRibbonBar()[0], "Add Scenario");
        return (worksheet, All<StrategyPlannerControl>(worksheet).Single(), all);
    }

    /// <summary>Edit Parameters with the dialog handed to anAnswer, which closes it.</summary>
    private static void EditParameters(StrategyPlannerWorksheetControl worksheet, Action<StrategyToolsParametersEditorForm> anAnswer)
    {
        EventHandler answer = (sender, e) =>
        {
            // ToList takes a snapshot because closing a form removes it from Application.OpenForms
            // while the loop runs, and the Visible filter picks only the shown editor.
            foreach (var editor in Application.OpenForms.OfType<StrategyToolsParametersEditorForm>().Where(f => f.Visible).ToList())
            {
                try
                {
                    anAnswer(editor);
                }
                finally
                {
                    // Closing in finally ends the dialog even when the action's assertion fails,
                    // so the click returns instead of waiting.
                    editor.Close();
                }
            }
        };
        Application.Idle += answer;
        try
        {
            Click(worksheet.GetRibbonBar()[0], "Edit Parameters");
        }
        finally
        {
            // The handler is removed in finally, so later dialogs are not answered by this test's
            // action.
            Application.Idle -= answer;
        }
    }

    /// <summary>The Add of each list beside the grid (the engine maps' and the tyre specs').</summary>
    private static void AddATyreAndAnEngineMap(StrategyToolsParametersEditorForm editor)
    {
        var adds = All<ToolStrip>(editor).SelectMany(b => b.Items.Cast<ToolStripItem>()).Where(i => i.Text == "Add").ToList();
        // Exactly two Add items are expected, one for each list, so another Add anywhere in the
        // editor would break this count.
        Assert.Equal(2, adds.Count);
        adds.ForEach(i => i.PerformClick());
    }

    [Fact]
    public void ATyreAndAnEngineMapAddedInTheEditorGiveTheScenarioAPlan()
    {
        var (worksheet, scenario, _) = OpenPlanner();

        EditParameters(worksheet, AddATyreAndAnEngineMap);
        Click(scenario.RibbonBar, "Generate Strategy");

        var strategy = scenario.Overview.SelectedStrategy;
        Assert.Equal("ALL", strategy.CarID);
        Assert.True(strategy.Stints.Count >= 2);
        Assert.True(strategy.Stints.Last().EndTime >= 2 * 3600);
    }

    [Fact]
    public void ClosingTheEditorUnchangedKeepsThePlan()
    {
        var (worksheet, scenario, _) = OpenPlanner();
        EditParameters(worksheet, AddATyreAndAnEngineMap);
        Click(scenario.RibbonBar, "Generate Strategy");
        var laps = scenario.Overview.SelectedStrategy.Stints.Select(s => s.NumberOfLaps).ToArray();

        // The action does nothing, so the editor is only opened and closed, and the stint laps
        // must stay the same.
        EditParameters(worksheet, editor => { });

        Assert.Equal(laps, scenario.Overview.SelectedStrategy.Stints.Select(s => s.NumberOfLaps).ToArray());
    }

    [Fact]
    public void ATyreRemovedInALaterEditorLeavesTheOthers()
    {
        var (worksheet, _, all) = OpenPlanner();
        EditParameters(worksheet, AddATyreAndAnEngineMap);

        // The first editor's lists are bound no more: a row removed in the second stays removed.
        EditParameters(worksheet, editor =>
        {
            var tyres = All<DataGridView>(editor).Single(g => g.DataSource is System.ComponentModel.BindingList<BeldeVel.StrategySimulation.TyreSpecParameters>);
            // The tyre list's tool strip is taken to be the control right after the grid in its
            // parent, so this depends on that order.
            var bar = (ToolStrip)tyres.Parent.Controls[tyres.Parent.Controls.GetChildIndex(tyres) + 1];
            bar.Items.Cast<ToolStripItem>().Single(i => i.Text == "Add").PerformClick();
            // Row 1 is the row just added, since row 0 holds the tyre added by the first editor.
            tyres.CurrentCell = tyres[0, 1];
            bar.Items.Cast<ToolStripItem>().Single(i => i.Text == "Remove").PerformClick();
        });

        // The set's own list ends up with one tyre, which shows the removal reached it.
        Assert.Single(all.TyreSpecsBindable);
    }
}
