using OxyPlot.Series;

namespace BeldeVel.Core.NETStandard.Graphing
{
    /// <summary>
    /// An OxyPlot line series that tells its plot when its points have changed: the owner fills
    /// Points and calls OnSeriesUpdated, the plot wrapper listens to HHOxyLineSeriesUpdated and
    /// redraws.
    /// </summary>
    public class HHOxyLineSeries : LineSeries
    {
        public event EventHandler HHOxyLineSeriesUpdated;

        public void OnSeriesUpdated()
        {
            HHOxyLineSeriesUpdated?.Invoke(this, EventArgs.Empty);
        }
    }
}
