/*
 * Implements the four limit properties, X and Y upper and lower, each as a wrapper round its own
 * field. Each setter ignores a value equal to the stored one, so listeners get one PropertyChanged
 * per real change, named after that property.
 */
namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot
{
    /// <summary>
    /// The data filter limits, stored in the fields that PostprocessDataPoint compares against,
    /// raising PropertyChanged on a real change like the other settings.
    /// </summary>
    public partial class ScatterPlotSeriesSettingsContainer
    {
        public partial double XUpperLimit
        {
            get => _xUpperLimit;
            set
            {
                // The check uses == on doubles: NaN never equals itself, so assigning NaN raises
                // PropertyChanged every time, while 0.0 and -0.0 count as equal and raise nothing.
                if (value == _xUpperLimit)
                {
                    return;
                }

                _xUpperLimit = value;
                // new(...) is a target-typed PropertyChangedEventArgs, and the ?. reads the
                // handler once, so nothing is raised when no one has subscribed.
                PropertyChanged?.Invoke(this, new(nameof(XUpperLimit)));
            }
        }

        public partial double XLowerLimit
        {
            get => _xLowerLimit;
            set
            {
                if (value == _xLowerLimit)
                {
                    return;
                }

                _xLowerLimit = value;
                PropertyChanged?.Invoke(this, new(nameof(XLowerLimit)));
            }
        }

        public partial double YUpperLimit
        {
            get => _yUpperLimit;
            set
            {
                if (value == _yUpperLimit)
                {
                    return;
                }

                _yUpperLimit = value;
                PropertyChanged?.Invoke(this, new(nameof(YUpperLimit)));
            }
        }

        public partial double YLowerLimit
        {
            get => _yLowerLimit;
            set
            {
                if (value == _yLowerLimit)
                {
                    return;
                }

                _yLowerLimit = value;
                PropertyChanged?.Invoke(this, new(nameof(YLowerLimit)));
            }
        }
    }
}
