/*
 * Holds the settings for drawing the strategy overview: which parameters and annotations appear on
 * each cell, tyre colours, how stints are coloured, the heat-map bounds and the race-results
 * column. Every setter compares the new value with the stored one and calls the inherited
 * OnPropertyChanged only when they differ, so listeners hear only of real changes. The list and
 * dictionary properties compare by reference, so only assigning a different instance is announced;
 * editing the current collection in place raises nothing. The Update methods are thin wrappers
 * that go through the same setters.
 */
using System.Collections.Generic;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using System.Drawing;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    /// <summary>
    /// Class including all aggregated options for strategy overview drawing
    /// </summary>
    public class StrategyOverviewOptions : BaseOverviewOptions
    {
        /// <summary>
        /// Parameters to be shown in the small white box on each cell
        /// </summary>
        public List<string> ParametersToShow
        {
            get => _parametersToShow;
            set
            {
                // List<T> does not override Equals, so assigning the same instance does nothing,
                // while a new list with identical items still raises a notification.
                if (Equals(_parametersToShow, value)) return;
                _parametersToShow = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Starts with three parameter names, so a fresh options object already has a populated
        /// list without any assignment.
        /// </summary>
        private List<string> _parametersToShow = new() { "Driver Name", "Sanitized Avg Lap Time", "Number of Laps in Stint" };

        /// <summary>
        /// Annotations to be drawn on each cell
        /// </summary>
        public List<string> Annotations
        {
            get => _annotations;
            set
            {
                if (Equals(_annotations, value)) return;
                _annotations = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Starts as an empty list rather than null, so callers can enumerate it before anything is
        /// assigned.
        /// </summary>
        private List<string> _annotations = new();

        public Color NewTyreColour
        {
            get => _newTyreColour;
            set
            {
                // System.Drawing.Color equality also compares the known-colour name and state, so
                // a named colour and the same ARGB built with FromArgb count as different and
                // raise a notification.
                if (_newTyreColour == value) return;
                _newTyreColour = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Has no initializer, so it starts as Color.Empty until the host assigns one; the other
        /// tyre colours below behave the same way.
        /// </summary>
        private Color _newTyreColour;

        public Color UsedTyreColour
        {
            get => _usedTyreColour;
            set
            {
                if (_usedTyreColour == value) return;
                _usedTyreColour = value;
                OnPropertyChanged();
            }
        }

        private Color _usedTyreColour;

        public Color UsedInPreviousSessionTyreColour
        {
            get => _usedInPreviousSessionTyreColour;
            set
            {
                if (_usedInPreviousSessionTyreColour == value) return;
                _usedInPreviousSessionTyreColour = value;
                OnPropertyChanged();
            }
        }

        private Color _usedInPreviousSessionTyreColour;

        public Color UnchangedTyreColour
        {
            get => _unchangedTyreColour;
            set
            {
                if (_unchangedTyreColour == value) return;
                _unchangedTyreColour = value;
                OnPropertyChanged();
            }
        }

        private Color _unchangedTyreColour;

        public bool DrawOutlineAroundCars
        {
            get => _drawOutlineAroundCars;
            set
            {
                if (_drawOutlineAroundCars == value) return;
                _drawOutlineAroundCars = value;
                OnPropertyChanged();
            }
        }

        private bool _drawOutlineAroundCars;

        /// <summary>
        /// Derives stint colours based on the selected mode (cars or drivers) or based on the degradation rate
        /// </summary>
        public eStrategyOverviewStintColourMode StrategyOverviewStintColourMode
        {
            get => _strategyOverviewStintColourMode;
            set
            {
                if (_strategyOverviewStintColourMode == value) return;
                _strategyOverviewStintColourMode = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Car is the starting colour mode, so stints are coloured per car until another mode is
        /// chosen.
        /// </summary>
        private eStrategyOverviewStintColourMode _strategyOverviewStintColourMode = eStrategyOverviewStintColourMode.Car;

        /// <summary>
        /// Lower threshold to be used in heat map (from no to high degradation) 
        /// </summary>
        public double LowerThresholdForHeatMap
        {
            get => _lowerThresholdForHeatMap;
            set
            {
                // Exact double comparison, so even a tiny rounding difference counts as a change
                // and raises a notification.
                if (_lowerThresholdForHeatMap == value) return;
                _lowerThresholdForHeatMap = value;
                OnPropertyChanged();
            }
        }

        private double _lowerThresholdForHeatMap = 1.5;

        /// <summary>
        /// Datum to be used as the fastest laptime
        /// </summary>
        public double DatumForDegradationHeatMap
        {
            get => _datumForDegradationHeatMap;
            set
            {
                if (_datumForDegradationHeatMap == value) return;
                _datumForDegradationHeatMap = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Has no initializer, so the datum starts at 0 while the lower threshold above starts at
        /// 1.5.
        /// </summary>
        private double _datumForDegradationHeatMap;

        /// <summary>
        /// Determines whether race results should be showed in the left side of the control
        /// </summary>
        public bool ShowRaceResults
        {
            get => _showRaceResults;
            set
            {
                if (_showRaceResults == value) return;
                _showRaceResults = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Race results are shown by default, with the column width below starting at 150.
        /// </summary>
        private bool _showRaceResults = true;

        /// <summary>
        /// Determines the width for the race results column in millimeters
        /// </summary>
        public float WidthForRaceResults
        {
            get => _widthForRaceResults;
            set
            {
                if (_widthForRaceResults == value) return;
                _widthForRaceResults = value;
                OnPropertyChanged();
            }
        }

        private float _widthForRaceResults = 150;

        /// <summary>
        /// Starts false; unlike the other fields, this one is declared before its property.
        /// </summary>
        private bool _colourTyresBySpecification;

        public bool ColourTyresBySpecification
        {
            get => _colourTyresBySpecification;
            set
            {
                if (_colourTyresBySpecification == value)
                    return;

                _colourTyresBySpecification = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Colors assigned to tyre specifications: Tyre specs as keys
        /// </summary>
        public Dictionary<string, string> TyreSpecificationColours
        {
            get => _tyreSpecificationColours;
            set
            {
                // Keys are tyre specification names and values are colour strings; as with the
                // lists, only a different dictionary instance raises a notification.
                if (Equals(_tyreSpecificationColours, value)) return;
                _tyreSpecificationColours = value;
                OnPropertyChanged();
            }
        }

        private Dictionary<string, string> _tyreSpecificationColours = new();

        /// <summary>
        /// Goes through the ParametersToShow setter, so the reference check and change notification
        /// apply as usual.
        /// </summary>
        public void UpdateListOfParametersToShow(List<string> aList)
        {
            ParametersToShow = aList;
        }

        /// <summary>
        /// Delegates to the one-argument overload, so it updates the list in the same way.
        /// </summary>
        public void UpdateListOfParametersToShow(List<string> aList, bool anUpdateRowHeight)
        {
            UpdateListOfParametersToShow(aList);
        }

        /// <summary>
        /// Goes through the Annotations setter, so assigning the current list again raises no
        /// notification.
        /// </summary>
        public void UpdateListOfAnnotations(List<string> aList)
        {
            Annotations = aList;
        }
    }
}
