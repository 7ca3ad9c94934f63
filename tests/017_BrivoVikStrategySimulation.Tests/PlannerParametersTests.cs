/*
 * Checks planner options and per-car parameters built from a collection with two sets. The shared
 * set "ALL" has a 6 h race. The set for car "7" has a 12 h race, a Soft tyre and one tyre set
 * constraint. Also checks that the collection saves to a file and loads back.
 */
using System.IO;
using System.Linq;
using BeldeVel.StrategySimulation;
using BrivoVik.StrategySimulation.Parameters;
using BrivoVik.StrategySimulation.Planner;
using Xunit;

namespace BrivoVik.StrategySimulation.Tests;

public class PlannerParametersTests
{
    private static StrategyToolsParameters MakeParameters()
    {
        var parameters = new StrategyToolsParameters();
        parameters.StrategyToolsParameterSets.Add(new StrategyToolsParameterSet { Name = "ALL", RaceDurationHours = 6 });
        var car7 = new StrategyToolsParameterSet { Name = "7", RaceDurationHours = 12 };
        var soft = new TyreSpecParameters { Name = "Soft" };
        car7.TyreSpecsBindable.Add(soft);
        // Only the first item is marked as reused; the test reads the first item as FL and the
        // fourth as RR.
        car7.TyreSpecSetConstraintsBindable.Add(new TyreSpecSetConstraint(
            new TyreSpecSetConstraintItem(true, soft.Id, soft.Name), new TyreSpecSetConstraintItem(false, soft.Id, soft.Name),
            new TyreSpecSetConstraintItem(false, soft.Id, soft.Name), new TyreSpecSetConstraintItem(false, soft.Id, soft.Name)));
        parameters.StrategyToolsParameterSets.Add(car7);
        return parameters;
    }

    [Fact]
    public void PlannerOptionsHoldOneEntryPerParameterSet()
    {
        var options = new StrategyPlannerOptions(MakeParameters());

        Assert.Equal(new[] { "ALL", "7" }, options.CarParameters.Select(c => c.Name));
        Assert.Equal("ALL", options.GetDefaultParameters.Name);
        // Options keep the sets in order, and hours become seconds: 12 h gives 43200 s.
        Assert.Equal(12 * 3600, options.CarParameters[1].RaceParameters.RaceDuration, 6);
        Assert.Equal("Soft", options.CarParameters[1].DefaultTyreSpec.Name);
    }

    [Fact]
    public void CarWithoutOwnSetTakesTheSharedSet()
    {
        // No set is named "99", so this car takes the shared set's 6 h, which is 21600 s.
        var car = new StrategyPlannerCarParameters(MakeParameters(), "99");

        Assert.Equal("99", car.Name);
        Assert.Equal(6 * 3600, car.RaceParameters.RaceDuration, 6);
    }

    [Fact]
    public void SavedParametersLoadBackWithTheirTyreSetConstraints()
    {
        // GetTempFileName creates the file, and the finally block deletes it even if an assertion
        // fails.
        string path = Path.GetTempFileName();
        try
        {
            MakeParameters().Save(path);
            var loaded = new StrategyToolsParameters();
            loaded.Load(path);

            var car7 = loaded.GetParametersForCar("7");
            Assert.Equal(12, car7.RaceDurationHours, 6);
            var constraint = Assert.Single(car7.TyreSpecSetConstraintsBindable);
            Assert.True(constraint.FL.IsReused);
            Assert.False(constraint.RR.IsReused);
            Assert.Equal("Soft", constraint.FR.Name);
        }
        finally
        {
            File.Delete(path);
        }
    }
}
