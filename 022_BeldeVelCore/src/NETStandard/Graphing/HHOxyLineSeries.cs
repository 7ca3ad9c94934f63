using OxyPlot;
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

        /// <summary>
        /// The points the series draws (from Points, or from ItemsSource through its mapping),
        /// for the plot wrapper's axis limits when Points is empty.
        /// </summary>
        public List<DataPoint> ActualPointsPublic
        {
            get { return ActualPoints; }
        }

        public void OnSeriesUpdated()
        {
            HHOxyLineSeriesUpdated?.Invoke(this, EventArgs.Empty);
        }
    }
}
