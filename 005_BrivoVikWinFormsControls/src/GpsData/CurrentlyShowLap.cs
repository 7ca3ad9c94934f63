/*
 * Wraps one plotted lap, a car with one of its laps, as a row of a grid. Most columns are getters
 * that read through Lap each time they are asked for, so they follow the lap object itself. The
 * coast and brake distances are plain properties that the row's owner fills in and that raise no
 * change notice. The three tick flags raise PropertyChanged only when their value really changes,
 * so a bound grid or the trace can react to a tick.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using BeldeVel.Core.NETStandard.Helpers;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// A row of the trace's lap grid: the plotted lap, its brake-zone figures and the grid's
    /// Delta Ref, Delta and Show ticks.
    /// </summary>
    public class CurrentlyShowLap : INotifyPropertyChanged
    {
        private bool _referenceForDelta;
        private bool _showDelta;
        /// <summary>
        /// Show starts ticked, so a new row's lap is drawn at once, while both delta ticks start
        /// off.
        /// </summary>
        private bool _showOnGraph = true;

        public CurrentlyShowLap(LapToPlotModel aLap)
        {
            Lap = aLap;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public LapToPlotModel Lap { get; set; }

        /// <summary>
        /// These getters go through Lap on every read, so Lap must be set before the grid reads a
        /// row, and replacing Lap raises no change notice for them.
        /// </summary>
        public string CarId => Lap.Car.Id;

        public int LapNumber => Lap.Lap.LapNumber;

        public string LapTime => LapTimeStrings.GetTimeStringTruncated(Lap.Lap.LapTime);

        public string FormattedCoastLength => Lap.Lap.LongestCoastDistance.ToString("0.0");

        /// <summary>
        /// Coast and brake distances measured back from the end of braking.
        /// </summary>
        public double DistanceToStartCoast { get; set; }

        public double DistanceToStartBrake { get; set; }

        /// <summary>
        /// One decimal place, using the current culture's decimal separator; for example 12.34
        /// gives "12.3".
        /// </summary>
        public string FormattedDistanceToStartCoast => DistanceToStartCoast.ToString("0.0");

        public string FormattedDistanceToStartBrake => DistanceToStartBrake.ToString("0.0");

        /// <summary>
        /// Lap distances that bound the shaded brake zone.
        /// </summary>
        public double StartCoastLapDistance { get; set; }

        public double EndBrakeLapDistance { get; set; }

        public bool ReferenceForDelta
        {
            get => _referenceForDelta;
            set
            {
                // Setting the value it already has returns here, so no PropertyChanged fires and a
                // bound grid is not refreshed for nothing; the other two flags work the same way.
                if (_referenceForDelta == value)
                    return;
                _referenceForDelta = value;
                OnPropertyChanged();
            }
        }

        public bool ShowDelta
        {
            get => _showDelta;
            set
            {
                if (_showDelta == value)
                    return;
                _showDelta = value;
                OnPropertyChanged();
            }
        }

        public bool ShowOnGraph
        {
            get => _showOnGraph;
            set
            {
                if (_showOnGraph == value)
                    return;
                _showOnGraph = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// CallerMemberName fills in the calling setter's name, so each flag raises the change for
        /// its own property. The ?. reads the handler once and invokes nothing when no one has
        /// subscribed.
        /// </summary>
        private void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
