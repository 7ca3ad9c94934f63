/*
 * Extends the strategy-overview car with stint analysis. It creates StintAnalysisStint items,
 * listens to their events and keeps one car-level series built from its enabled, visible stints
 * according to CarSeriesMode. Lap messages are routed by StintID to the matching stint, and then
 * the car series is rebuilt. Double-clicking toggles the whole car, which hides or restores the
 * stint series and raises RefreshRequired. Option changes are stored and pushed to every existing
 * stint.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;

using NodaTime;
using OxyPlot.Series;

using BeldeVel.Core.NETStandard.Graphing;

using BrivoVik.Core;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

using BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class StintAnalysisCar : StrategyOverviewCar
    {
        /// <summary>
        /// There is one series per car, titled with the car ID. UpdateCarSeries rebuilds it from
        /// scratch each time.
        /// </summary>
        private HHOxyLineSeries _carSeries;
        /// <summary>
        /// These two flags are kept so that stints created later by GetNewStintItem receive the
        /// current settings.
        /// </summary>
        private bool _showStintGraphsVsStintLapNumber;
        private bool _calculateAverageForRaisingAverage;

        public event EventHandler RefreshRequired;

        public HHOxyLineSeries CarSeries => _carSeries;
        public eCarSeriesMode CarSeriesMode { get; set; }
        public bool CarSeriesPlotsAllPoints { get; set; }
        public bool IsEnabled { get; set; }

        public StintAnalysisCar(string aCarID, 
                                string aCategoryID,
                                Color aCarColour,
                                StrategyOverviewOptions anOptions,
                                bool aShowAlternateStrategy,
                                eCarSeriesMode aCarSeriesMode,
                                bool aShowStintGraphsVsStintLapNumber,
                                bool aCalculateAverageForRaisingAverage,
                                double trackLength) : 
                        base(aCarID, aCategoryID, aCarColour, anOptions, aShowAlternateStrategy, trackLength)
        {
            // Cars start enabled, so their series is filled and their border is drawn 2 wide.
            IsEnabled = true;
            this.CarSeriesMode = aCarSeriesMode;
            _showStintGraphsVsStintLapNumber = aShowStintGraphsVsStintLapNumber;
            _calculateAverageForRaisingAverage = aCalculateAverageForRaisingAverage;

            _carSeries = new HHOxyLineSeries() { Title = aCarID };
            _carSeries.Color = BrivoVik.Core.OxyPlotHelpers.GetOxyColor(aCarColour);
         }

        /// <summary>
        /// Called by the base class to create each stint. Every stint gets the car's current flags
        /// and TrackLength, and both its events are wired to this car.
        /// </summary>
        protected override StrategyOverviewStint GetNewStintItem(StrategyOverviewCar aCar, 
                                                                 Guid aStintID, 
                                                                 int aStintIndex,
                                                                 Color aCarColour,
                                                                 bool aLapTimeInSeconds,
                                                                 StrategyOverviewOptions anOptions)
        {
            StintAnalysisStint stint = new StintAnalysisStint(
                aCar, aStintID, aStintIndex, aCarColour, aLapTimeInSeconds, anOptions, _showStintGraphsVsStintLapNumber, _calculateAverageForRaisingAverage, TrackLength);
            stint.GraphSeriesRefreshed += Stint_GraphSeriesRefreshed;
            stint.StintEnabledChanged += Stint_StintEnabledChanged;
            return stint;
        }

        /// <summary>
        /// When a stint is switched on or off, listeners are told to refresh first, then the car
        /// series is rebuilt and notified.
        /// </summary>
        private void Stint_StintEnabledChanged(object sender, StintEnabledChangedEventArgs e)
        {
            this.RefreshRequired?.Invoke(this, new EventArgs());
            UpdateCarSeries(true);
        }

        private void Stint_GraphSeriesRefreshed(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Updates the colour of all of the stints for this particular car.
        /// </summary>
        /// <param name="aNewColour">the new colour</param>
        protected override void UpdateCarDrawingColour(Color aNewColour)
        {
            base.UpdateCarDrawingColour(aNewColour);

            // The foreach casts each element, so this relies on DrawableElements holding only
            // stints made by GetNewStintItem.
            foreach (StintAnalysisStint stint in this.DrawableElements)
            {
                stint.StintBestFitSeries.Color = BrivoVik.Core.OxyPlotHelpers.GetOxyColor(aNewColour);
                stint.StintLineSeries.Color = BrivoVik.Core.OxyPlotHelpers.GetOxyColor(aNewColour);
                stint.StintRaisingAverageSeries.Color = BrivoVik.Core.OxyPlotHelpers.GetOxyColor(aNewColour);
            }
            _carSeries.Color = BrivoVik.Core.OxyPlotHelpers.GetOxyColor(aNewColour);
        }

        /// <summary>
        /// Rebuilds the car series from its enabled stints by CarSeriesMode: the lap times over the
        /// race lap number (LapTimes; only the laps enabled for calculations unless
        /// CarSeriesPlotsAllPoints), or one point per stint over the stint number with its average
        /// lap time, base lap time or degradation (values not yet calculated are left out). A
        /// disabled car has an empty series.
        /// </summary>
        public void UpdateCarSeries(bool aRefreshAllowed)
        {
            // The series is cleared first, so a disabled car ends with no points.
            _carSeries.Points.Clear();
            if (this.IsEnabled)
            {
                // Ordering by StintIndex keeps the points in stint order, whatever order
                // DrawableElements has.
                foreach (StintAnalysisStint stint in this.DrawableElements.Cast<StintAnalysisStint>().Where(x => x.IsEnabled && !x.IsHidden).OrderBy(x => x.StintIndex))
                {
                    StintLapContainer laps = stint.StintLapContainer;
                    if (CarSeriesMode == eCarSeriesMode.LapTimes)
                    {
                        // For example, lap 12 (enabled, 95.2) and lap 13 (disabled) add only (12,
                        // 95.2), unless CarSeriesPlotsAllPoints is set.
                        foreach (StintLapV2 lap in laps.StintLaps.Where(x => CarSeriesPlotsAllPoints || x.Enabled))
                        {
                            _carSeries.Points.Add(new OxyPlot.DataPoint(lap.LapNumber, lap.LapTime));
                        }
                        continue;
                    }

                    // Every mode other than AverageLapTime and BaseLapTime falls through to
                    // TyreDegradation.
                    double value = CarSeriesMode switch
                    {
                        eCarSeriesMode.AverageLapTime => laps.AverageLapTime,
                        eCarSeriesMode.BaseLapTime => laps.BaseLapTime,
                        _ => laps.TyreDegradation
                    };
                    if (value != double.MaxValue)
                    {
                        // For example, stint index 2 with an average of 96.4 adds the point (2,
                        // 96.4).
                        _carSeries.Points.Add(new OxyPlot.DataPoint(stint.StintIndex, value));
                    }
                }
            }

            // Passing false lets callers change the points without notifying the plot, for example
            // while handling several updates.
            if (aRefreshAllowed)
            {
                _carSeries.OnSeriesUpdated();
            }
        }

        /// <summary>
        /// Recalculates each stint but does not rebuild _carSeries. UpdateCarSeries has to be
        /// called separately for the car series to reflect the new values.
        /// </summary>
        public void UpdateAllStintCalculations()
        {
            foreach (StintAnalysisStint stint in this.DrawableElements)
            {
                stint.UpdateStintCalculations();
            }
        }

        /// <summary>
        /// Includes every stint, even disabled or hidden ones. The series are grouped per stint in
        /// the order lap time, best fit, raising average. For example, two stints with all three
        /// flags set give six series.
        /// </summary>
        public List<LineSeries> GetAllStintLineSeries(bool aShowLapTimeSeries, bool aShowBestFitSeries, bool aShowStintRaisingAverage)
        {
            List<LineSeries> lineSeries = new List<LineSeries>();
            foreach (StintAnalysisStint stint in this.DrawableElements)
            {
                if (aShowLapTimeSeries)
                {
                    lineSeries.Add(stint.StintLineSeries);
                }
                if (aShowBestFitSeries)
                {
                    lineSeries.Add(stint.StintBestFitSeries);
                }
                if (aShowStintRaisingAverage)
                {
                    lineSeries.Add(stint.StintRaisingAverageSeries);
                }
            }
            return lineSeries;
        }
        public void HandleLapUIUpdateMessage(LapUIUpdateMessage aMessage, bool aRefreshAllowed)
        {
            // A message for a stint this car does not own is ignored, and the series is not
            // rebuilt.
            StintAnalysisStint stint = (StintAnalysisStint)this.DrawableElements.FirstOrDefault(x => x.ID == aMessage.StintID);
            if (stint == null)
            {
                return;
            }
            stint.HandleLapUIUpdateMessage(aMessage, aRefreshAllowed);
            UpdateCarSeries(aRefreshAllowed);
        }

        public void HandleLapEnabledUIUpdateMessage(LapEnabledUIUpdateMessage aMessage, bool aRefreshAllowed)
        {
            StintAnalysisStint stint = (StintAnalysisStint)this.DrawableElements.FirstOrDefault(x => x.ID == aMessage.StintID);
            if (stint == null)
            {
                return;
            }
            // Only the car series rebuild uses aRefreshAllowed; the stint handler is called
            // without it.
            stint.HandleLapEnabledUIUpdateMessage(aMessage);
            UpdateCarSeries(aRefreshAllowed);
        }

        protected override float GetBorderWidth()
        {
            // Enabled cars get a thicker border, which shows their state.
            return this.IsEnabled ? 2 : 1;
        }

        /// <summary>
        /// A left double-click toggles the car. On enabling, each stint's series visibility is
        /// restored from that stint's own IsEnabled. On disabling, all stint series are hidden.
        /// Each stint is notified, then listeners, then the car series is rebuilt, which leaves it
        /// empty when the car is disabled.
        /// </summary>
        public override void HandleDoubleClick(MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                this.IsEnabled = !this.IsEnabled;
                foreach (StintAnalysisStint stint in this.DrawableElements)
                {
                    if (this.IsEnabled)
                    {
                        stint.SetSeriesVisibility(stint.IsEnabled);
                    }
                    else
                    {
                        stint.SetSeriesVisibility(false);
                    }
                    stint.OnSeriesUpdated();
                }
                this.RefreshRequired?.Invoke(this, new EventArgs());
                this.UpdateCarSeries(true);
            }
        }

        public void UpdateShowStintGraphsVsStintLapNumber(bool aShowStintGraphsVsStintLapNumber)
        {
            // The new value is stored first so that stints created later also get it, and then it
            // is applied to each existing stint.
            _showStintGraphsVsStintLapNumber = aShowStintGraphsVsStintLapNumber;
            foreach (StintAnalysisStint stint in this.DrawableElements)
            {
                stint.UpdateShowStintGraphsVsStintLapNumber(_showStintGraphsVsStintLapNumber);
            }
        }

        public void UpdateCalculateAverageForRaisingAverage(bool aCalculateAverageForRaisingAverage)
        {
            // The new value is stored for future stints and then pushed to each existing stint, as
            // in UpdateShowStintGraphsVsStintLapNumber.
            _calculateAverageForRaisingAverage = aCalculateAverageForRaisingAverage;
            foreach (StintAnalysisStint stint in this.DrawableElements)
            {
                stint.UpdateCalculateAverageForRaisingAverage(_calculateAverageForRaisingAverage);
            }
        }
    }
}
