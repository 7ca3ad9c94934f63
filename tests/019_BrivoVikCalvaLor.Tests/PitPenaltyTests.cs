/*
 * Checks the pit penalty worked out from a ReportHistory, and the in-lap energy kept with a pit
 * record. AddCar loads the same four laps for each car, optionally with a pit, and sets the
 * current lap to 4 before PitPenaltyCalculator.Compute reads the history. A car without its own
 * pit gets a value from the cars that pitted, and the out flag reports that fallback.
 */
using BrivoVik.CalvaLor;
using Xunit;

namespace BrivoVik.CalvaLor.Tests;

public class PitPenaltyTests
{
    // Lap 1 and 4 green at 100 s; lap 2 the in-lap, lap 3 the out-lap, both 130 s.
    private static void AddCar(ReportHistory history, string car, bool withPit)
    {
        history.UpsertLapMessage(car, 1, 1, 1, false, false, 100, 100, "Green", false, false, "A", null, 1);
        history.UpsertLapMessage(car, 2, 1, 2, true, false, 230, 130, "Green", false, false, "A", null, 1);
        history.UpsertLapMessage(car, 3, 1, 1, false, true, 360, 130, "Green", false, false, "B", null, 1);
        history.UpsertLapMessage(car, 4, 1, 2, false, false, 460, 100, "Green", false, false, "B", null, 1);
        if (withPit)
            history.UpsertPit(car, 1, 2, 3, 220, 250, 30, null, null, null, null, null, 1);
        history.SetCurrentLap(car, 4);
    }

    [Fact]
    public void PenaltyIsPitLapsMinusStopMinusTwoLaps()
    {
        var history = new ReportHistory();
        AddCar(history, "7", withPit: true);

        double? penalty = PitPenaltyCalculator.Compute(history, "7", out bool isFallback);

        // 130 + 130 - 30 = 230; minus 2 x 100 = 30.
        Assert.Equal(30.0, penalty.Value, 6);
        Assert.False(isFallback);
    }

    [Fact]
    public void CarWithoutPitTakesTheOtherCarsAverage()
    {
        var history = new ReportHistory();
        AddCar(history, "7", withPit: true);
        AddCar(history, "8", withPit: false);

        double? penalty = PitPenaltyCalculator.Compute(history, "8", out bool isFallback);

        // Car 8 has no pit, so it takes the 30 s of car 7, the only car that pitted, and is
        // flagged as a fallback.
        Assert.Equal(30.0, penalty.Value, 6);
        Assert.True(isFallback);
    }

    [Fact]
    public void NoCarWithAPitGivesNoPenalty()
    {
        var history = new ReportHistory();
        AddCar(history, "8", withPit: false);

        // With no pit anywhere there is nothing to average, so the result is null and no fallback
        // is flagged.
        Assert.Null(PitPenaltyCalculator.Compute(history, "8", out bool isFallback));
        Assert.False(isFallback);
    }

    [Fact]
    public void CarPitsGiveTheInLapEnergy()
    {
        var history = new ReportHistory();
        AddCar(history, "7", withPit: false);
        history.UpsertPit("7", 1, 2, 3, 220, 250, 30, 95.5, 90.0, 10.0, 95.5, 12.5, 1);

        Assert.Equal(12.5, Assert.Single(history.GetCarPits("7", 4)).LastIn);
    }
}
