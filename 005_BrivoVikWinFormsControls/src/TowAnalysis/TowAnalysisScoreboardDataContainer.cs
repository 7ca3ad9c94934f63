/*
 * One scoreboard row per car: display columns for actual and no-tow position, best no-tow lap, the
 * lap and session time it was set and its minimum gap, plus driver and team names and a scatter
 * series for the graph. Each tow crossing is appended to _loopCrossings; UpdateTowSeries rebuilds
 * the graph points from the valid ones, turning rolling lap time into speed with the track length,
 * and GetUpdatedNoTowTime rescans the same list for the best crossing at a given gap threshold.
 * Track length and the minimum speed are set by the owning control.
 */
using System;
using System.Collections.Generic;

using System.Linq;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

using System.Drawing;
using BrivoVik.WinFormsControls.ElementConfiguration;

using System.ComponentModel;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Graphing;


using BrivoVik.WinFormsControls.Scoreboards;
using OxyPlot.Series;

namespace BrivoVik.WinFormsControls.TowAnalysis
{
    public partial class TowAnalysisScoreboardDataContainer : BaseUICar, IIdentifiableDataContainer, IHighlightRow,
        IFilterableItem, INotifyColumnChanged, IItemWithDriverReportName, ITowAnalysisDataContainer
    {
        #region Columns

        [DisplayName("P Act")]
        public TimeDataType ActualPosition { get; set; } = new TimeDataType(
            "ActualPosition",true, false, false, false,"", RefDisplayMode.Value, false, false, false, 1, true);

        /// <summary>
        /// Written by TowAnalysisHelpers.UpdateNoTowPositions as a 1-based rank of BestNoTow.
        /// </summary>
        [DisplayName("P NT")]
        public TimeDataType NoTowPosition { get; set; } = new TimeDataType(
            "NoTowPosition" ,true, false, false, false, "", RefDisplayMode.Value, false, false, false, 1, true);

        [DisplayName("No Tow")]
        public TimeDataType BestNoTow { get; set; } = new TimeDataType(
            "BestNoTow",new TimeDataTypeInitializationContainer()
            {
                IsDeltaAble = true,
                IsAllowedSpeed = true
            }
        );

        [DisplayName("Best In")]
        public TimeDataType BestInNoTow { get; set; } = new TimeDataType(
            "BestInNoTow", new TimeDataTypeInitializationContainer()
            {
                IsInteger = true,
                DoubleFormatString = "0",
                IsAllowedMinutes = false
            }
        );

        [DisplayName("Best At")]
        public TimeDataType BestAtNoTow { get; set; } = new TimeDataType(
            "BestAtNoTow", new TimeDataTypeInitializationContainer()
            {
                IsTruncated = false,
                AlwaysShowHours = true,
                DoubleFormatString = "0"
            }
        );

        [DisplayName("Min Gap")]
        public TimeDataType NoTowMinGapToCarInFront { get; set; } = new TimeDataType(
            "NoTowMinGapToCarInFront", new TimeDataTypeInitializationContainer()
            {
                
            }
        );
        
        #endregion

        private string _driverName;
        private string _teamName;
        
        /// <summary>
        /// Read by UpdateTowSeries; the owning control overwrites this default for each new car.
        /// </summary>
        [Browsable(false)]
        public double MinSpeedThreshold { get; set; } = 150;
        
        /// <summary>
        /// The car ID is also the series title, so it names the car in the legend and tracker; the
        /// tracker shows it and the two point values to four decimals. trackLength may still be
        /// double.MaxValue if no track message has arrived.
        /// </summary>
        public TowAnalysisScoreboardDataContainer(string aCarID, Color aCarColor, string aCategoryID, string aCarMake, double trackLength)
            : base(aCarID,aCarID, aCarColor, aCategoryID, "")
        {
            Series = new ScatterSeries();
            Series.Title = aCarID;
            Series.MarkerFill = OxyPlotHelpers.GetOxyColor(aCarColor);
            Series.MarkerSize = 3;
            Series.MarkerType = OxyPlot.MarkerType.Circle;
            Series.TrackerFormatString = "{0} " + Environment.NewLine + "{1}: {2:0.####} " + Environment.NewLine + "{3}: {4:0.####} ";
            _trackLength = trackLength;
        }
        
        /// <summary>
        /// Keeps the marker fill in step with the car colour.
        /// </summary>
        protected override void OnCarColourChanged()
        {
            base.OnCarColourChanged();
            Series.MarkerFill = OxyPlotHelpers.GetOxyColor(CarColor);
        }

        [Browsable(false)] 
        public ScatterSeries Series { get; set; }
        

        /// <summary>
        /// Reads and writes the base myCarID field directly; Export uses it for the Car # column.
        /// </summary>
        public string CarNumber
        {
            get
            {
                return myCarID;
            }
            set
            {
                myCarID = value;
            }
        }

        /// <summary>
        /// Driver grade flags are always false for this row type.
        /// </summary>
        [Browsable(false)]
        public bool IsPlatinumDriver { get { return false; } }
        [Browsable(false)]
        public bool IsGoldDriver { get { return false; } }
        [Browsable(false)]
        public bool IsSilverDriver { get { return false; } }
        [Browsable(false)]
        public bool IsBronzeDriver { get { return false; } }

        [DisplayName("Driver")]
        public string DriverReportName
        {
            get { return _driverName; }
            set
            {
                _driverName = value;
                RaiseNotifyColumnChangedEvent("DriverReportName");
            }
        }
        
        public string TeamName
        {
            get
            {
                return _teamName;
            }
            set
            {
                _teamName = value;
                RaiseNotifyColumnChangedEvent("TeamName");
            }
        }

        [Browsable(false)] public string ItemID { get { return CarID; } }
        [Browsable(false)] public string SecondarySortID { get { return ActualPosition.ToString(); } }

        [Browsable(false)]
        public bool IsRowHightLighted { get; set; }

        [Browsable(false)]
        public Color RowColour
        {
            get { return CarColor; }
            set { CarColor = value; }
        }

        public event NotifyColumnChangedEventEventHandler NotifyColumnChangedEvent;

        public void RaiseNotifyColumnChangedEvent(string aName)
        {
            NotifyColumnChangedEvent?.Invoke(aName);
        }

        private List<TowSectionCrossingItem> _loopCrossings = new List<TowSectionCrossingItem>();

        #region UI Events

        /// <summary>
        /// Excludes crossings whose lap time or gap is double.MaxValue and those with a gap of zero
        /// or less; a new list is built on each call and serves both the graph and the CSV export.
        /// </summary>
        public List<TowSectionCrossingItem> GetValidLoopCrossings()
        {
            return _loopCrossings.Where(x => x.RollingLapTime != double.MaxValue && 
                                             x.MinimumRollingGapInFront != double.MaxValue &&
                                             x.MinimumRollingGapInFront > 0).ToList();
        }
        
        private Dictionary<string, double> _lastCrossingTimePerCar = new Dictionary<string, double>();
        
        /// <summary>
        /// Records this crossing under the loop's own name first, then subtracts the last time seen
        /// at its previous line. E.g. previous line at 100.0 and this line at 132.5 give 32.5; null
        /// until the previous line has been crossed since the last clear.
        /// </summary>
        public double? GetSectorTime(OnTrackLoopInformation onTrackLoopInformation, double crossingTime)
        {
            _lastCrossingTimePerCar[onTrackLoopInformation.Name] = crossingTime;
            if (_lastCrossingTimePerCar.ContainsKey(onTrackLoopInformation.PreviousTimeLine))
            {
                return crossingTime - _lastCrossingTimePerCar[onTrackLoopInformation.PreviousTimeLine];
            }
            return null;
        }
        
        private int _currentLapNumber = 1;
        
        
        /// <summary>
        /// Takes the completed-lap count as the control passes it, already converted from a
        /// zero-based index.
        /// </summary>
        public void UpdateLapNumber(int numberOfLapsCompleted)
        {
            _currentLapNumber = numberOfLapsCompleted;
        }

        private double _lastLoopCrossingSessionTime;
        
        /// <summary>
        /// True when the session time is earlier than the stored last crossing time.
        /// </summary>
        public bool ShouldIgnoreLoopCrossing(double sessionTime)
        {
            return sessionTime < _lastLoopCrossingSessionTime;
        }

        public TowAnalysisLoopCrossing HandleLoopCrossing(
            string loopName, 
            double sessionTime,
            double? gapToCarInFront,
            int numberOfPreviousLapSectorsToIgnore)
        {
            return null;
        }
        
        private double _trackLength = double.MaxValue;
        /// <summary>
        /// Does not rebuild points; speeds change on the next UpdateTowSeries.
        /// </summary>
        public void UpdateTrackLength(double trackLength)
        {
            _trackLength = trackLength;
        }

        /// <summary>
        /// The default style keeps the current marker type, and a size of exactly 10 is skipped so
        /// the current size, such as the 3 set in the constructor, stays.
        /// </summary>
        public void UpdateSeriesMarker(BeldeVel.ReportGeneration.Globals.eMarkerStyle markerStyle, int markerSize)
        {
            if (markerStyle != BeldeVel.ReportGeneration.Globals.eMarkerStyle.DefaultMarkerStyle)
            {
                Series.MarkerType = OxyPlotHelpers.ConvertMarkerStyle(markerStyle);
            }

            if (markerSize == 10) return;
            Series.MarkerSize = markerSize;
        }

        #endregion
        
        /// <summary>
        /// Each new crossing rebuilds the whole series, so the work per crossing grows with the
        /// number stored.
        /// </summary>
        public void AddCrossing(TowSectionCrossingItem crossingItem)
        {
            _loopCrossings.Add(crossingItem);
            UpdateTowSeries();
        }
        
        /// <summary>
        /// Refills the car's points of the lap speed vs gap graph: one point per valid crossing,
        /// the gap to the car in front against the rolling lap speed, leaving out crossings slower
        /// than MinSpeedThreshold.
        /// </summary>
        public void UpdateTowSeries()
        {
            // Cleared first so a rebuild never duplicates points.
            Series.Points.Clear();
            foreach (TowSectionCrossingItem crossing in GetValidLoopCrossings())
            {
                double speed = GetSpeedForCrossingRollingLapTime(crossing);
                if (speed < MinSpeedThreshold) continue;
                Series.Points.Add(new ScatterPoint(crossing.MinimumRollingGapInFront, speed));
            }
        }

        /// <summary>
        /// Converts a rolling lap time in seconds to miles per hour when the track length is in
        /// metres. E.g. 4000 m over 90 s: 4000 / 1609.344 is about 2.485 miles, 90 s is 0.025 h,
        /// giving about 99.4.
        /// </summary>
        private double GetSpeedForCrossingRollingLapTime(TowSectionCrossingItem crossing)
        {
            double lapTimeInHours = crossing.RollingLapTime / 3600d;

            return _trackLength / 1609.344 / lapTimeInHours;
        }
        
        
        /// <summary>
        /// Forgets the last timing line times, so the first sector time after the pit returns null.
        /// </summary>
        public void HandlePitCrossing()
        {
            _lastCrossingTimePerCar.Clear();
        }

        
        /// <summary>
        /// Resets BestNoTow and forgets stored crossings, timing-line times and lap state.
        /// </summary>
        public void ClearCalculations()
        {
            BestNoTow.SetValue(double.MaxValue);
            _lastCrossingTimePerCar.Clear();
            _loopCrossings.Clear();
            _currentLapNumber = 1;
            _lastLoopCrossingSessionTime = 0;
        }
        
        
        /// <summary>
        /// Uses strict less-than, so of two equal qualifying lap times the earlier crossing wins;
        /// returns null when no crossing has both values set and a gap at or above the threshold.
        /// </summary>
        public TowSectionCrossingItem GetUpdatedNoTowTime(
            double towGapToCarInFrontThreshold)
        {
            // Calculate new no tow
            double minNoTow = double.MaxValue;
            TowSectionCrossingItem bestNoTowCrossing = null;
            foreach (TowSectionCrossingItem crossing in _loopCrossings)
            {
                if (crossing.MinimumRollingGapInFront != double.MaxValue &&
                    crossing.RollingLapTime != double.MaxValue &&
                    crossing.MinimumRollingGapInFront >= towGapToCarInFrontThreshold &&
                    crossing.RollingLapTime < minNoTow)
                {
                    minNoTow = crossing.RollingLapTime;
                    bestNoTowCrossing = crossing;
                }
            }

            return bestNoTowCrossing;
        }
    }
}
