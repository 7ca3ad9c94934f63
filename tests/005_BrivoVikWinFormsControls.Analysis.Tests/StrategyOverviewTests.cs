/*
 * Drives a StrategyOverview through ReceiveUIUpdateMessage and then inspects its car rows and
 * their stint bars through ElementOwners.OriginalList. Two helpers build the car and stint
 * messages. Reflection on the base type of StrategyOverviewDesignable reaches the private
 * refresh-timer handler and timer field. This lets tests tick the refresh by hand and look at the
 * timer after disposal. Each test makes and disposes its own overview.
 */
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;
using Xunit;

namespace BrivoVikWinFormsControls.Analysis.Tests;

public class StrategyOverviewTests
{
    private static CarUIUpdateMessage CarAdd(string car) =>
        new CarUIUpdateMessage(car, Guid.Empty, "GT3", System.Drawing.Color.Red, CarUIUpdateMessage.MessageType.Add, "Team", "Make", "Tyres", false, Guid.Empty, car, default, 1);

    /// <summary>
    /// The lap count comes from the lap span: laps 13 to 24 give 24 - 13 + 1 = 12. End minus start
    /// fills two duration arguments, so stint 2 gets 2270 - 1110 = 1160. The last lap and the end
    /// time are passed as well.
    /// </summary>
    private static StintUIUpdateMessage Stint(string car, Guid id, int number, int firstLap, int lastLap, double start, double end, StintUIUpdateMessage.StintMessageTypeEnum type) =>
        new StintUIUpdateMessage(car, Guid.Empty, id, number, firstLap, lastLap - firstLap + 1, lastLap - firstLap + 1, 90, 90, 0, "D1", type, start, lastLap, end, end - start, end - start, 89, 89);

    /// <summary>
    /// Single throws when the car has no row or has two, so every call also checks that the car
    /// exists exactly once.
    /// </summary>
    private static List<StrategyOverviewStint> StintsOf(StrategyOverview overview, string car) =>
        overview.ElementOwners.OriginalList.Cast<StrategyOverviewCar>().Single(c => c.ItemID == car).DrawableElements;

    // A car that pitted twice shows one stint bar per stint, in the order they were driven.
    [Fact]
    public void ACarShowsAStintBarPerStintAfterItsPitStops()
    {
        using var overview = new StrategyOverview(3600, 40);
        overview.ReceiveUIUpdateMessage(CarAdd("7"));
        Guid first = Guid.NewGuid(), second = Guid.NewGuid(), third = Guid.NewGuid();
        // Stint 3 arrives first and stints 1 and 2 after it. The expected order first, second,
        // third therefore holds only if the overview orders the bars itself rather than keeping
        // arrival order.
        overview.ReceiveUIUpdateMessage(Stint("7", third, 3, 25, 30, 2300, 2750, StintUIUpdateMessage.StintMessageTypeEnum.CurrentStint));
        overview.ReceiveUIUpdateMessage(Stint("7", first, 1, 1, 12, 0, 1080, StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint));
        overview.ReceiveUIUpdateMessage(Stint("7", second, 2, 13, 24, 1110, 2270, StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint));

        Assert.Equal(new[] { first, second, third }, StintsOf(overview, "7").Select(s => s.ID));
    }

    // An update of a known stint changes that bar instead of adding one; stints of a car that was
    // never added are dropped.
    [Fact]
    public void StintUpdatesReplaceTheirBarAndUnknownCarsAreIgnored()
    {
        using var overview = new StrategyOverview(3600, 40);
        overview.ReceiveUIUpdateMessage(CarAdd("7"));
        Guid stint = Guid.NewGuid();
        overview.ReceiveUIUpdateMessage(Stint("7", stint, 1, 1, 5, 0, 450, StintUIUpdateMessage.StintMessageTypeEnum.CurrentStint));
        // Same stint id with a later end, 450 then 1080, so this message has to update the
        // existing bar rather than add one.
        overview.ReceiveUIUpdateMessage(Stint("7", stint, 1, 1, 12, 0, 1080, StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint));
        // Car 9 never had a CarAdd message.
        overview.ReceiveUIUpdateMessage(Stint("9", Guid.NewGuid(), 1, 1, 12, 0, 1080, StintUIUpdateMessage.StintMessageTypeEnum.EndOfStint));

        Assert.Single(StintsOf(overview, "7"));
        Assert.Equal(1080, StintsOf(overview, "7")[0].EndTime);
        Assert.DoesNotContain(overview.ElementOwners.OriginalList.Cast<StrategyOverviewCar>(), c => c.ItemID == "9");
    }

    private class CountingOverview : StrategyOverview
    {
        /// <summary>
        /// Counts calls to Refresh; the override still calls the base, so painting behaves as
        /// usual.
        /// </summary>
        public int Refreshes;
        public CountingOverview() : base(3600, 40) { }
        public override void Refresh() { Refreshes++; base.Refresh(); }
        /// <summary>
        /// Invokes the timer's handler directly through reflection, so a test runs one refresh tick
        /// synchronously instead of waiting on the WinForms timer. This breaks if the handler is
        /// renamed or stops being a non-public instance method on that type.
        /// </summary>
        public void Tick() => typeof(StrategyOverviewDesignable).BaseType
            .GetMethod("HandleRefreshTimer", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(this, new object[] { this, EventArgs.Empty });
    }

    // A filter tree edit is applied on the next refresh tick, which then repaints the hidden row.
    [Fact]
    public void DeferredFilterEditRepaintsOnTheNextTick()
    {
        using var overview = new CountingOverview();
        overview.ReceiveUIUpdateMessage(CarAdd("7"));
        // A tick before the filter edit, so the edit is the only change the second tick has to
        // apply.
        overview.Tick();
        overview.FilterObject.RaiseFilterChanged(BrivoVik.WinFormsControls.Filtering.eFilterObjectUpdateSource.FilterTreeUpdated);
        // Counting starts only after the edit, so Refreshes sees just what the next tick does, and
        // the assert expects exactly one refresh.
        overview.Refreshes = 0;
        overview.Tick();

        Assert.False(overview.ElementOwners.OriginalList.Single().Visible);
        Assert.Equal(1, overview.Refreshes);
    }

    // With the x axis on auto, the leader's estimate of a lap-based race end puts the axis in laps.
    [Fact]
    public void AutoAxisShowsLapsForALapBasedRace()
    {
        using var overview = new StrategyOverview(3600, 40) { AutoXAxisMode = true };
        // EstimatedFinishingPosition 1 marks the estimate as the leader's. Its LapBased end mode
        // is what should switch DistanceMode on while AutoXAxisMode is set.
        overview.ReceiveUIUpdateMessage(new EstimatedTimeRemainingUIUpdateMessage { EstimatedFinishingPosition = 1, CurrentEstimatedRace = new EstimatedRace { RaceEndMode = eRaceEndMode.LapBased } });

        Assert.True(overview.DistanceMode);
    }

    // A track message also reaches the cars the filter hides, so they have the length when shown.
    [Fact]
    public void ATrackMessageGivesItsLengthToHiddenCarsToo()
    {
        using var overview = new StrategyOverview(3600, 40);
        overview.ReceiveUIUpdateMessage(CarAdd("7"));
        // The filter is refreshed before the track message arrives; the test still expects the
        // single car row to get 4.2.
        overview.RefreshFilter(false);
        overview.ReceiveUIUpdateMessage(new TrackUIUpdateMessage("All", 0, new BrivoVik.Core.Definitions.DataContainers.TrackDefinition(new(), new(), new(), new(), new(), new(), "T", 4.2, 10, "PSF")));

        Assert.Equal(4.2, overview.ElementOwners.OriginalList.Single().TrackLength);
    }

    // A closed (disposed) overview's refresh timer no longer ticks.
    [Fact]
    public void DisposingTheOverviewStopsItsRefreshTimer()
    {
        var overview = new StrategyOverview(3600, 40);
        // The private timer is fetched before Dispose so that its Enabled flag can be checked
        // afterwards.
        var timer = (System.Windows.Forms.Timer)typeof(StrategyOverviewDesignable).BaseType
            .GetField("myRefreshTimer", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).GetValue(overview);
        overview.Dispose();

        Assert.False(timer.Enabled);
    }
}
