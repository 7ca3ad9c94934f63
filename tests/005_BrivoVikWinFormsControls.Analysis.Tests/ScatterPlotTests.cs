using System.Drawing;
using BeldeVel.Core.NETStandard.Enums;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.Graphing.ScatterPlot;
using OxyPlot;
using Xunit;
using static BeldeVel.ReportGeneration.Globals;

namespace BrivoVikWinFormsControls.Analysis.Tests;

// The scatter plot's car item as the plot joins it: laps into the plot's data cache, the car
// item reading them for its axes and drawing the best-fit line of its points.
public class ScatterPlotTests
{
    private static readonly Guid Stint = Guid.NewGuid();

    private static LapUIUpdateMessage Lap(int number, double time) =>
        new LapUIUpdateMessage("7", Guid.Empty, Guid.NewGuid(), Stint, number, time, "Ann", eTrackStatus.Green, number * time,
            eBestType.None, 0, 0, 1, 0, 1, 1, number * time, 1, number, false, false, true, 0, false, false, 0, false);

    private static ScatterPlotCarItem CarWithLaps(ScatterPlotSeriesSettingsContainer settings, params double[] lapTimes)
    {
        var cache = new ScatterPlotDataCache();
        for (int i = 0; i < lapTimes.Length; i++)
        {
            cache.ReceiveUIUpdateMessage(Lap(i + 1, lapTimes[i]));
        }
        var car = new ScatterPlotCarItem("7", Color.Red, "LMP2", "", eDashStyle.Solid, 1, 3, eMarkerStyle.Circle, Color.Red,
            ScatterPlotDataTypes.LapNumber, ScatterPlotDataTypes.LapTime, _ => settings, true, false, cache, null);
        car.UpdateAxesModes(ScatterPlotDataTypes.LapNumber, ScatterPlotDataTypes.LapTime);
        return car;
    }

    [Fact]
    public void RegressionLineRunsThroughTheLapTimesOfACar()
    {
        var car = CarWithLaps(new ScatterPlotSeriesSettingsContainer { BestFitVisible = true }, 100, 99.5, 98.5, 98);

        // Least squares over (1,100) (2,99.5) (3,98.5) (4,98): slope -0.7, offset 100.75,
        // drawn across the laps' X range.
        var line = car.CarLinearRegressionSeries.Points.OrderBy(p => p.X).ToList();
        Assert.Equal(2, line.Count);
        Assert.Equal(1, line[0].X);
        Assert.Equal(100.05, line[0].Y, 6);
        Assert.Equal(4, line[1].X);
        Assert.Equal(97.95, line[1].Y, 6);
    }

    // Fewer than three points give no line; a lap outside the enabled Y filter is no point and
    // leaves a break where it would stand.
    [Fact]
    public void FilteredLapsAreLeftOutAndTooFewPointsGiveNoLine()
    {
        var settings = new ScatterPlotSeriesSettingsContainer { BestFitVisible = true, YLowerLimit = 90, YUpperLimit = 110, YDataPointFilterEnabled = true };
        var car = CarWithLaps(settings, 100, 150, 99);

        Assert.Equal(new double?[] { 100, null, 99 }, car.CarSeries.DataPoints.Select(p => p.Y));
        Assert.Empty(car.CarLinearRegressionSeries.Points);
    }

    private class Plot : ScatterPlotUserControl
    {
        public List<DataPoint> PointsOf(string car) => _cars.Single(c => c.CarID == car).CarSeries.Series.Points;
    }

    // A position change after the lap is plotted moves that lap's point on a position axis.
    [Fact]
    public void APositionChangeMovesThePlottedPointOfTheLastLap()
    {
        var cache = new ScatterPlotDataCache();
        using var plot = new Plot { YAxisModeId = "Position" };
        plot.FilterObject.ListOfCars.Add("7");
        cache.ReceiveUIUpdateMessage(new CarUIUpdateMessage("7", Guid.Empty, "LMP2", Color.Red, CarUIUpdateMessage.MessageType.Add, "Team", "", "", false, Guid.Empty, "#7", eDashStyle.Solid, 1));
        cache.ReceiveUIUpdateMessage(Lap(1, 100));
        cache.ReceiveUIUpdateMessage(new PositionUIUpdateMessage("7", Guid.Empty, 3, PositionUIUpdateMessage.PositionType.Overall, PositionUIUpdateMessage.PositionUpdateLocationEnum.Lap));

        Assert.Equal(new[] { new DataPoint(1, 3) }, plot.PointsOf("7"));
    }
}
