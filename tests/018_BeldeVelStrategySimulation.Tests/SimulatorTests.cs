/*
 * Checks the strategy simulator on a plain car and race. The tests cover stint lap counts, pit
 * stop and race times for a three-stint plan, and the longest stint the tank allows. They also
 * cover a planned stint cut to that length and an XML round trip of a plan. Every stint runs on
 * one tyre spec and one engine map, and no track status changes are fed in.
 */
using BeldeVel.StrategySimulation;
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.Strategy;
using Xunit;

namespace BeldeVel.StrategySimulation.Tests;

public class SimulatorTests
{
    private static readonly Guid TyreId = Guid.NewGuid();
    private static readonly Guid MapId = Guid.NewGuid();

    // A 100 s lap, 100 l tank at 2 l a lap, a 30 min race, 20 s in the pit lane.
    private static Simulator MakeSimulator(double raceDuration = 1800, double maximumStintDuration = 0)
    {
        var race = new SimulationRaceParameters
        {
            RaceDuration = raceDuration,
            TimeForPitLane = 20,
            TrackLength = 5000,
            TrackRatioAtPitIn = 0.95,
            TrackRatioAtPitOut = 0.05,
            PitInLapTimeRatio = 1,
            PitOutLapTimeRatio = 1,
            TyreUsageRatioFL = 1, TyreUsageRatioFR = 1, TyreUsageRatioRL = 1, TyreUsageRatioRR = 1,
            SafetyCarLapTime = 150,
            FullCourseYellowLapTime = 150,
            CatchingSafetyCarFactor = 1,
            MaximumStintDuration = maximumStintDuration,
            MaximumTotalTyresUsed = 99,
        };
        var car = new SimulationCarParameters
        {
            BaseLapTime = 100,
            FuelTankCapacity = 100,
            FuelMargin = 0,
            FuelFlowRate = 2,
            YellowFuelConsumptionFactor = 1,
            FormationLapFuelConsumptionFactor = 1,
            TimeForFourTyreChange = 10,
            Name = "car",
        };
        var tyres = new Dictionary<Guid, TyreSpecParameters> { { TyreId, new TyreSpecParameters() { Id = TyreId, Name = "S" } } };
        // The map's green fuel consumption of 2 gives the 2 l used per lap.
        var maps = new Dictionary<Guid, EngineMapParameters> { { MapId, new EngineMapParameters { Id = MapId, GreenFuelConsumption = 2 } } };
        return new Simulator(race, car, new List<TrackStatusChange>(), SimulatorStepMode.NormalStep, tyres, maps);
    }

    /// <summary>
    /// Builds a stint of the given laps with the same tyre ID on all four corners and the single
    /// engine map.
    /// </summary>
    private static StrategyPlanStint Stint(int laps) =>
        new StrategyPlanStint(laps, false, false, TyreChangeSetConstraint.All, new TyreSet<Guid>(TyreId, TyreId, TyreId, TyreId), MapId, TyreSet<bool>.All(false));

    [Fact]
    public void SimulateStrategy_ThreeStintsTwoStops_ReportsStintsAndRaceTime()
    {
        var sim = MakeSimulator();
        var plan = new StrategyPlan("three stints");
        plan.AddStint(Stint(6));
        plan.AddStint(Stint(6));
        plan.AddStint(Stint(6));

        var result = sim.SimulateStrategy(plan, false);

        Assert.Equal(new[] { 6, 6, 6 }, result.Stints.Select(s => s.NumberOfLaps));
        Assert.Equal(18, result.NumberOfLaps);
        // Each stop: 20 s pit lane, 12 l at 2 l/s and 10 s for four tyres.
        Assert.Equal(16.0, result.Stints[1].PitStopTime, 3);
        // Stint 1 starts after stint 0's 6 × 100 = 600 s plus one stop of 20 s in the pit lane and
        // 16 s stationary, giving 636 s. The race total adds two such 36 s stops to 1800 s of
        // laps.
        Assert.Equal(636.0, result.Stints[1].StartTime, 3);
        Assert.Equal(18 * 100 + 2 * 36, result.Time, 3);
    }

    [Fact]
    public void MaximumStint_RunsUntilTheTankIsEmpty()
    {
        // A 10000 s race leaves room for 50 laps of 100 s (5000 s), so the tank sets the limit
        // rather than the default race length of 1800 s.
        var sim = MakeSimulator(10000);
        var ids = new TyreSet<Guid>(TyreId, TyreId, TyreId, TyreId);

        var stint = sim.MaximumStint(new TyreSet<string>("FL", "FR", "RL", "RR"), ids, MapId);

        // 100 l at 2 l a lap.
        Assert.Equal(50, stint.NumberOfLaps);
    }

    [Fact]
    public void SimulateStrategy_StintLongerThanTheTank_IsCutToTheMaximumStint()
    {
        var sim = MakeSimulator(10000);
        var plan = new StrategyPlan("too long");
        // 60 laps would need 120 l, which is more than the 100 l tank holds.
        plan.AddStint(Stint(60));
        plan.AddStint(Stint(60));

        var result = sim.SimulateStrategy(plan, false);

        Assert.Equal(50, result.Stints[0].NumberOfLaps);
        // The second stint begins after the first one ends, with the pit stop between them.
        Assert.True(result.Stints[1].StartTime > result.Stints[0].EndTime);
    }

    [Fact]
    public void StrategyPlan_SaveAndLoadXml_KeepsNameAndStints()
    {
        var plan = new StrategyPlan("saved") { DeltaFuelTarget = 0.5 };
        plan.AddStint(Stint(7));
        plan.AddStint(Stint(9));
        var doc = new System.Xml.XmlDocument();
        var element = doc.CreateElement("Plan");
        doc.AppendChild(element);

        plan.SaveToXML(element);
        var loaded = new StrategyPlan();
        loaded.LoadFromXML(element);

        Assert.Equal("saved", loaded.Name);
        // The Id, the name, DeltaFuelTarget and the stint laps all come back from the element.
        Assert.Equal(plan.Id, loaded.Id);
        Assert.Equal(0.5, loaded.DeltaFuelTarget);
        Assert.Equal(new[] { 7, 9 }, loaded.Stints.Select(s => s.NumberOfLaps));
    }
}
