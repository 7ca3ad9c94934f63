using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.LiveCrossingOrder;
using BrivoVik.WinFormsControls.Push2Pass;
using Xunit;

namespace BrivoVikWinFormsControls.Analysis.Tests;

public class OnTrackOrderTests
{
    // The push-to-pass dashboard's cars, which it sorts with this manager in track-position mode.
    private static Push2PassCarModel Car(string id) => new Push2PassCarModel(id, System.Drawing.Color.Red, "", "");

    private static SectorUIUpdateMessage Crossing(string car, int nextSector, double time, eSectorTypes mode = eSectorTypes.FlyingSector) =>
        new SectorUIUpdateMessage(car, Guid.Empty, Guid.Empty, 1, 30, nextSector - 1, "S" + nextSector, "", eTrackStatus.Green, time, time, mode, 1, 1, Guid.Empty) { NextSectorIndex = nextSector };

    // Cars are put in track order from their loop crossings: the one furthest round the lap
    // first, within one sector the earlier crossing first, stopped cars last.
    [Fact]
    public void CarsAreOrderedByTheirLastLoopCrossings()
    {
        var cars = new List<Push2PassCarModel> { Car("1"), Car("2"), Car("3"), Car("4") };
        var manager = new OnTrackOrderManager<Push2PassCarModel>(cars);
        Assert.True(manager.HandleSectorUIUpdateMessage(Crossing("1", 2, 100)));
        manager.HandleSectorUIUpdateMessage(Crossing("2", 3, 105));
        manager.HandleSectorUIUpdateMessage(Crossing("3", 2, 98));
        manager.HandleSectorUIUpdateMessage(Crossing("4", 3, 101));
        cars[1].IsStoppedOnTrack = true;

        cars.Sort(manager.CompareCarsForOnTrackOrder);

        Assert.Equal(new[] { "4", "3", "1", "2" }, cars.Select(c => c.CarID));
    }

    // Only flying-sector crossings move a car; an unknown car is reported as not found.
    [Fact]
    public void OtherSectorModesAndUnknownCarsAreIgnored()
    {
        var cars = new List<Push2PassCarModel> { Car("1") };
        var manager = new OnTrackOrderManager<Push2PassCarModel>(cars);
        Assert.False(manager.HandleSectorUIUpdateMessage(Crossing("1", 2, 100, eSectorTypes.LastSector)));
        Assert.False(manager.HandleSectorUIUpdateMessage(Crossing("9", 2, 100)));
        Assert.Equal(0, cars[0].LastSectorIndexCrossing);
    }

    // Cars that first arrive in a bulk refresh are still laid out in car-number order.
    [Fact]
    public void TheDashboardSortsCarsFirstSeenInABulkRefresh()
    {
        using var dashboard = new Push2PassDashboardControl { Size = new System.Drawing.Size(400, 200) };
        var bulk = new BulkRefreshDataUIUpdateMessage();
        foreach (string car in new[] { "10", "2" })
            bulk.ListOfUIUpdateMessages.Add(new CarUIUpdateMessage(car, Guid.Empty, "GT3", System.Drawing.Color.Red, CarUIUpdateMessage.MessageType.Add, "Team", "Make", "Tyres", false, Guid.Empty, car, default, 1));
        bulk.ListOfUIUpdateMessages.ForEach(dashboard.FilterObject.ReceiveUIUpdateMessage);
        dashboard.ReceiveUIUpdateMessage(bulk);
        dashboard.Width = 401;

        var tiles = dashboard.Controls.OfType<Push2PassCarView>().OrderBy(v => v.Left);
        Assert.Equal(new[] { "2", "10" }, tiles.Select(v => v.Push2PassCarModel.CarID));
    }
}
