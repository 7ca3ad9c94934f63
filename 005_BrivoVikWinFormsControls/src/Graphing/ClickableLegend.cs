using OxyPlot;
using OxyPlot.Legends;
using OxyPlot.Series;
using System.Linq;

namespace BrivoVik.WinFormsControls.Graphing;

/// <summary>
/// OxyPlot Legend for custom use - Only select based on click rather than hover
/// </summary>
internal class ClickableLegend : Legend
{
    /// <summary>
    /// Null outside hit tests started here, and None marks a hover probe. LegendHitTest acts only
    /// when this is set and isn't Right.
    /// </summary>
    private OxyMouseButton? _lastHitTestButton;

    /// <summary>
    /// Returns a hit result for the series whose legend entry is at 'point', leaving its visibility unchanged.
    /// </summary>
    public new HitTestResult TryHitForHover(ScreenPoint point, double tolerance = 10)
    {
        if (!IsLegendVisible || !PlotModel.IsLegendVisible || !IsPointInLegend(point))
        {
            return null;
        }

        // Save the initial visibility of each series
        var initialSeriesVisibility = PlotModel.Series
            .ToDictionary(s => s, s => s.IsVisible);

        // Perform the legend hit test, and toggle series visibility if one of the legend entries were hit
        var show = ShowInvisibleSeries;
        // Lets entries of hidden series be hit during the probe.
        ShowInvisibleSeries = true;

        _lastHitTestButton = OxyMouseButton.None;
        LegendHitTest(new HitTestArguments(point, tolerance));
        _lastHitTestButton = null;

        ShowInvisibleSeries = show;

        // Check what series was toggled
        Series toggledSeries = null;
        // The base hit test toggles visibility, so the changed series is the one hit. It is
        // switched back so that hovering never toggles.
        foreach (var (s, wasVisible) in initialSeriesVisibility)
        {
            if (s.IsVisible != wasVisible)
            {
                toggledSeries = s;
                s.IsVisible = wasVisible; // Revert visibility
                break;
            }
        }

        if (toggledSeries != null)
        {
            PlotModel.InvalidatePlot(false);
            return new HitTestResult(toggledSeries, point, toggledSeries);
        }
        else
        {
            return null;
        }
    }

    /// <summary>
    /// Toggles the visibility of a series if 'point' is on the series' legend.
    /// </summary>
    public bool ToggleFromClick(ScreenPoint point, OxyMouseButton button)
    {
        // Right clicks never toggle and return false.
        if (button == OxyMouseButton.Right)
        {
            return false;
        }
        if (!IsLegendVisible || !PlotModel.IsLegendVisible || !IsPointInLegend(point))
        {
            return false;
        }

        _lastHitTestButton = button;
        // Tolerance 0 means only a point directly on an entry counts.
        LegendHitTest(new HitTestArguments(point, 0));
        _lastHitTestButton = null;

        return true;
    }

    protected override HitTestResult LegendHitTest(HitTestArguments args)
    {
        // Ignores calls not started by the methods above, and right clicks.
        if (_lastHitTestButton == OxyMouseButton.Right || _lastHitTestButton == null)
        {
            return null;
        }

        return base.LegendHitTest(args);
    }
}
