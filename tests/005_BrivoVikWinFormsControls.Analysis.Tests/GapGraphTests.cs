using System.Drawing;
using System.Windows.Forms;
using BeldeVel.Core.NETStandard.Enums;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.Graphing;
using OxyPlot;
using OxyPlot.Series;
using Xunit;

// The classes build WinForms controls, whose drawing under Mono (libgdiplus) does not stand
// several threads at once: they run one after another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BrivoVikWinFormsControls.Analysis.Tests;

// The gap graph control as a worksheet joins it: car and lap messages in, one gap series per
// car on its plot.
public class GapGraphTests
{
    private static LapUIUpdateMessage Lap(string car, int number, double elapsed, eTrackStatus status = eTrackStatus.Green) =>
        new LapUIUpdateMessage(car, Guid.Empty, Guid.NewGuid(), Guid.Empty, number, elapsed, "Ann", status, elapsed,
            eBestType.None, 0, 0, 1, 0, 1, 1, elapsed, 1, number, false, false, true, 0, false, false, 0, false);

    private static CarUIUpdateMessage Car(string car) =>
        new CarUIUpdateMessage(car, Guid.Empty, "LMP2", Color.Red, CarUIUpdateMessage.MessageType.Add, "Team " + car, "", "", false, Guid.Empty, "#" + car, eDashStyle.Solid, 1);

    private static List<DataPoint> SeriesOf(GapGraphUserControl graph, string car)
    {
        var plot = FindPlot(graph);
        return plot.PlotModel.Series.OfType<LineSeries>().Single(s => s.Title == car).Points.ToList();
    }

    private static RennoFen FindPlot(Control parent)
    {
        foreach (Control child in parent.Controls)
        {
            if (child is RennoFen plot) return plot;
            var found = FindPlot(child);
            if (found != null) return found;
        }
        return null;
    }

    private static GapGraphUserControl GraphWithTwoCars(eGapGraphType type)
    {
        var graph = new GapGraphUserControl { AxisMode = eGapGraphAxisMode.LapNumber, ReferenceLapTime = 100, GraphType = type, ReferenceCarID = "7" };
        graph.FilterObject.ListOfCars.Add("7");
        graph.FilterObject.ListOfCars.Add("8");
        // The cars come in the opening bulk message, which puts the selected ones on the plot.
        graph.ReceiveUIUpdateMessage(new BulkRefreshDataUIUpdateMessage(Guid.Empty, new List<IUIUpdateMessage> { Car("7"), Car("8") }, eBulkMessageSource.Undefined));
        graph.ReceiveUIUpdateMessage(Lap("7", 1, 101));
        graph.ReceiveUIUpdateMessage(Lap("8", 1, 102.5));
        graph.ReceiveUIUpdateMessage(Lap("7", 2, 203));
        graph.ReceiveUIUpdateMessage(Lap("8", 2, 201));
        return graph;
    }

    // Against a reference lap time each car's gap is its elapsed time less that many reference
    // laps: 101 after lap 1 at 100 a lap is +1.
    [Fact]
    public void GapGraphPlotsEachCarsGapToTheReferenceLapTime()
    {
        using var graph = GraphWithTwoCars(eGapGraphType.ReferenceLapTime);

        Assert.Equal(new[] { new DataPoint(1, 1), new DataPoint(2, 3) }, SeriesOf(graph, "7"));
        Assert.Equal(new[] { new DataPoint(1, 2.5), new DataPoint(2, 1) }, SeriesOf(graph, "8"));
    }

    // Against a reference car the other cars' gaps are their elapsed times less the reference
    // car's at the end of the same lap.
    [Fact]
    public void WithACarAsReferenceTheGapsAreToThatCar()
    {
        using var graph = GraphWithTwoCars(eGapGraphType.CarAsReference);

        var points = SeriesOf(graph, "8");
        Assert.Equal(new[] { new DataPoint(1, 1.5), new DataPoint(2, -2) }, points);
    }

    // Reset under yellow: on a yellow lap the gaps are taken from the class leader's (best
    // elapsed 201 against 200, an offset of 1), and the green laps after it keep that offset.
    [Fact]
    public void UnderYellowTheGapsAreResetToTheClassLeader()
    {
        using var graph = GraphWithTwoCars(eGapGraphType.ReferenceLapTime);
        graph.ReceiveUIUpdateMessage(Lap("8", 3, 301, eTrackStatus.Yellow));
        graph.ReceiveUIUpdateMessage(Lap("7", 3, 303, eTrackStatus.Yellow));
        graph.ReceiveUIUpdateMessage(Lap("8", 4, 401.5));
        graph.ReceiveUIUpdateMessage(Lap("7", 4, 402));

        Assert.Equal(new[] { 1d, 3, 2, 1 }, SeriesOf(graph, "7").Select(p => p.Y));
        Assert.Equal(new[] { 2.5, 1, 0, 0.5 }, SeriesOf(graph, "8").Select(p => p.Y));
    }
}
