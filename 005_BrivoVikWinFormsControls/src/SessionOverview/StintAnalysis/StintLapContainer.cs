/*
 * Holds one stint's laps, sorted by race lap number. From the enabled laps it derives a
 * least-squares line of lap time against stint lap number, the average lap time, the in-lap number
 * and a raising average. Lap and lap-enabled messages update the list, then call
 * FullRefreshOfCalculations, which runs RefreshCalculations, copies raw lap times into
 * FuelCorrectedLapTime and rebuilds the raising average. The three fitted values raise their
 * change events only when they differ, and the owning stint uses these events to refresh its text.
 * double.MaxValue and Int32.MaxValue mark values with nothing to show.
 */
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using System.Linq;
using BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;
using System.Collections.Generic;
using Meta.Numerics.Statistics;
using System;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class StintLapContainer
    {
        /// <summary>
        /// The raising average reads this same list instance, so laps added here are seen there
        /// without copying.
        /// </summary>
        private List<StintLapV2> _stintLaps;
        private double _lastLapTime;

        /// <summary>
        /// double.MaxValue here and Int32.MaxValue below mean the value is not calculated yet or
        /// there are too few laps.
        /// </summary>
        private double _baseLapTime = double.MaxValue;
        private double _tyreDegradation = double.MaxValue;
        private double _averageLapTime = double.MaxValue;
        private int _pitLapNumber = Int32.MaxValue;
        private double _bestStintLap = double.MaxValue;

        private bool _isNewEnabling = true;

        private StintAnalysisRaisingAverage _raisingAverage;

        private StrategyOverviewOptions _options;

        public List<StintLapV2> StintLaps { get { return _stintLaps; } }
        public StintAnalysisRaisingAverage RaisingAverage { get { return _raisingAverage; } }

        public double BaseLapTime { get { return _baseLapTime; } }
        public double TyreDegradation { get { return _tyreDegradation; } }
        public double AverageLapTime { get { return _averageLapTime; } }
        public int PitLapNumber { get { return _pitLapNumber; } }
        public double BestStintLapTime { get { return _bestStintLap; } }

        public StintLapContainer(StrategyOverviewOptions anOptions)
        {
            _options = anOptions;

            _stintLaps = new List<StintLapV2>();
            _raisingAverage = new StintAnalysisRaisingAverage(_stintLaps);
        }

        /// <summary>
        /// Used by Clone. Wraps the given list and builds a new raising average over it; no events
        /// are wired.
        /// </summary>
        private StintLapContainer(StrategyOverviewOptions anOptions, List<StintLapV2> aListOfLaps)
        {
            _options = anOptions;
            _stintLaps = aListOfLaps;

            _raisingAverage = new StintAnalysisRaisingAverage(_stintLaps);
        }

        /// <summary>
        /// Re-enables laps flagged DisabledByEnhanced and clears that flag on enabled laps. The
        /// best time is the minimum over all laps, enabled or not. An empty stint changes nothing.
        /// </summary>
        public void RecalculateEnabledLaps()
		{
            if (_stintLaps.Count == 0)
            {
                return;
            }

            // ensure no calculations are done on container of laps with no laps in it
            _bestStintLap = _stintLaps.Min(x => x.LapTime);

            foreach (StintLapV2 lap in _stintLaps)
            {
                if ( lap.DisabledByEnhanced )
				{
                    lap.Enabled = true;
				}

                if (lap.Enabled )
                {
                    // After the loop this holds the time of the last enabled lap in list order.
                    _lastLapTime = lap.LapTime;
                    lap.DisabledByEnhanced = false;
                }
            }

            List<StintLapV2> filteredLaps = _stintLaps.Where(x => x.Enabled).ToList();

            if (filteredLaps.Count > 2)
            {
                MultivariateSample sample = new MultivariateSample(new string[] { "LapNumber", "LapTime" });

                foreach (StintLapV2 lap in filteredLaps)
                {
                    sample.Add(lap.StintLapNumber, lap.LapTime);
                }

                MultiLinearRegressionResult linFit = sample.LinearRegression(1);
                double gradient = linFit.Parameters[0].Estimate.Value;
                double intercept = linFit.Parameters[1].Estimate.Value;

                // With three or more enabled laps, every lap still disabled was disabled by the
                // user, so it is not flagged DisabledByEnhanced and stays disabled.
                foreach (StintLapV2 lap in _stintLaps)
                {
                    if (lap.Enabled)
                    {
                        lap.DisabledByEnhanced = false;
                    }
                    else
                    {
                        lap.DisabledByEnhanced = false;
                    }
                }
            }
        }

		/// <summary>
		/// Order matters: fitted values and their events come first. Then each lap's
		/// FuelCorrectedLapTime is reset to its raw time, and finally the raising average is
		/// rebuilt from the list.
		/// </summary>
		public void FullRefreshOfCalculations()
		{
			RefreshCalculations();

			foreach (StintLapV2 lap in _stintLaps)
			{
				lap.FuelCorrectedLapTime = lap.LapTime;
			}

			_raisingAverage.UpdateRaisingAverageList();
		}

		public void RefreshCalculations()
		{
            // The first lap flagged InLap, in lap order, gives the pit lap. PitLapNumberChanged is
            // raised whenever such a lap exists, whether or not the number changed.
            StintLapV2? inLap = _stintLaps.Where(x => x.InLap).FirstOrDefault();
			
			if ( inLap != null )
			{
                _pitLapNumber = inLap.LapNumber;
                PitLapNumberChanged?.Invoke(this, new EventArgs());
            }
            else
            {
                _pitLapNumber = Int32.MaxValue;
            }

            List<StintLapV2> filteredLaps = _stintLaps.Where(x => x.Enabled ).ToList();
            
            // Fewer than three enabled laps give no fit, and base time and degradation go back to
            // double.MaxValue.
            if (filteredLaps.Count > 2)
            {
                // Samples are pairs of stint lap number and lap time, and LinearRegression(1) fits
                // column 1, lap time, against lap number. The code reads Parameters[0] as the
                // slope and Parameters[1] as the intercept.
                MultivariateSample sample = new MultivariateSample(new string[] { "LapNumber", "LapTime" } );
                
                foreach (StintLapV2 lap in filteredLaps )
                {
                    sample.Add(lap.StintLapNumber, lap.LapTime);
                }

                MultiLinearRegressionResult linFit = sample.LinearRegression(1);
                double gradient = linFit.Parameters[0].Estimate.Value;
                double intercept = linFit.Parameters[1].Estimate.Value;
                
                double averageLapTime = filteredLaps.Average(x => x.LapTime);
                
                double newTyreDegradation = gradient;
                // Base lap time is the fitted value at stint lap 1. Example: slope 0.05 and
                // intercept 90.00 give degradation 0.05 and base 90.05.
                double newBaseLapTime = intercept + gradient;

                // The comparison is exact, so any change, however small, raises the event.
                if (_baseLapTime != newBaseLapTime )
                {
                    _baseLapTime = newBaseLapTime;
                    BaseLapTimeChanged?.Invoke(this, new EventArgs());
                }

                if (_tyreDegradation != newTyreDegradation)
                {
                    _tyreDegradation = newTyreDegradation;
                    TyreDegradationChanged?.Invoke(this, new EventArgs());
                }

                if (_averageLapTime != averageLapTime)
                {
                    _averageLapTime = averageLapTime;
                    AverageLapTimeChanged?.Invoke(this, new EventArgs());
                }
            }
            else
            {
				if (_baseLapTime != double.MaxValue)
				{
                    _baseLapTime = double.MaxValue;
                    BaseLapTimeChanged?.Invoke(this, new EventArgs());
				}

                if (_tyreDegradation != double.MaxValue)
                {
                    _tyreDegradation = double.MaxValue;
                    TyreDegradationChanged?.Invoke(this, new EventArgs());
                }
            }
        }

		public StintLapContainer Clone()
		{
            return new StintLapContainer(_options, _stintLaps.Select(x => x.Clone()).ToList());
		}

		public event EventHandler BaseLapTimeChanged;
		public event EventHandler TyreDegradationChanged;
		public event EventHandler AverageLapTimeChanged;
		public event EventHandler PitLapNumberChanged;

		/// <summary>
		/// Adds the lap of the message to the stint, or updates the lap with its ID when the stint
		/// holds it already, keeps the laps in lap order and recalculates. Returns true: the
		/// stint's graph series need rebuilding.
		/// </summary>
		public bool HandleLapUIUpdateMessage(LapUIUpdateMessage aMessage)
		{
			// Laps are matched by ID, so a message with a new lap number for a known ID updates
			// that lap rather than adding one.
			StintLapV2 lap = _stintLaps.FirstOrDefault(x => x.ID == aMessage.LapID);
			if (lap == null)
			{
				_stintLaps.Add(new StintLapV2(aMessage.LapID, aMessage.ElapsedTime, aMessage.LapNumber, aMessage.StintLapNumber, aMessage.Laptime, aMessage.TrackStatus, aMessage.IsInLap, aMessage.IsOutLap, aMessage.EnabledForCalculations));
				// The list is sorted by race lap number after each add, so the series built from
				// it follow lap order.
				_stintLaps.Sort((x, y) => x.LapNumber.CompareTo(y.LapNumber));
			}
			else
			{
				lap.ElapsedTime = aMessage.ElapsedTime;
				lap.LapNumber = aMessage.LapNumber;
				lap.StintLapNumber = aMessage.StintLapNumber;
				lap.LapTime = aMessage.Laptime;
				lap.TrackStatus = aMessage.TrackStatus;
				lap.InLap = aMessage.IsInLap;
				lap.OutLap = aMessage.IsOutLap;
				lap.Enabled = aMessage.EnabledForCalculations;
			}

			FullRefreshOfCalculations();
			return true;
		}

		/// <summary>
		/// An unknown lap ID changes no flag but still triggers a full recalculation.
		/// </summary>
		public void HandleLapEnabledUIUpdateMessage(LapEnabledUIUpdateMessage aMessage)
		{
			StintLapV2 updatedLap = _stintLaps.Where(x => x.ID == aMessage.LapID).FirstOrDefault();
			
			if ( updatedLap != null )
			{
				updatedLap.Enabled = aMessage.IsEnabled;
			}

            FullRefreshOfCalculations();
		}
	}
}
