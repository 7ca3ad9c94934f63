/*
 * Shows one stint in the stint-analysis view. It owns a StintLapContainer, which keeps the stint's
 * laps and fitted values, and three OxyPlot line series built from it: lap times, best-fit line
 * and raising average. Lap, lap-enabled and stint messages go to the container, and
 * RefreshGraphSeries then rebuilds the series. The container's change events refresh the text
 * caches that the base drawing looks up by parameter name. When CombinedStint is set, each message
 * is also forwarded to it, renumbered where needed. Double-clicking toggles IsEnabled, which shows
 * or hides the series and raises StintEnabledChanged.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BeldeVel.Core.NETStandard.Graphing;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;
using BrivoVik.WinFormsControls.StringDrawing;
using OxyPlot.Series;
using OxyPlot;
using BrivoVik.Core.Definitions.UIUpdate;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public class StintAnalysisStint : StrategyOverviewStint
    {
        /// <summary>
        /// Holds this stint's laps and fitted values. It is only assigned in the constructor, so
        /// the event handlers hooked there stay attached.
        /// </summary>
        private StintLapContainer _stintLapContainer;

        /// <summary>
        /// Text caches for the four parameters served by GetStringDrawerCacheForParameter. The
        /// container's change events write them, and HandleElementWidthChanged flags them to be
        /// measured again.
        /// </summary>
        private StringDrawerCache _baseLapTimeCache = new StringDrawerCache();
        private StringDrawerCache _tyreDegradationCache = new StringDrawerCache();
        private StringDrawerCache _averageLapTimeCache = new StringDrawerCache();
        private StringDrawerCache _pitLapNumberTimeCache = new StringDrawerCache();

        /// <summary>
        /// Cycled by stint index so that consecutive stints differ by dash pattern. Example: index
        /// 7 gives 7 % 5 = 2, which is Dot.
        /// </summary>
        private static LineStyle[] LineStyles = { LineStyle.Solid, LineStyle.Dash, LineStyle.Dot, LineStyle.LongDash, LineStyle.DashDot };

        private HHOxyLineSeries _stintLineSeries;
        private HHOxyLineSeries _stintBestFitSeries;
        private HHOxyLineSeries _stintRaisingAverageSeries;
        
        /// <summary>
        /// When true, graph X values use the lap number within the stint; otherwise they use the
        /// race lap number. Changed through UpdateShowStintGraphsVsStintLapNumber.
        /// </summary>
        private bool _showStintGraphsVsStintLapNumber;
        /// <summary>
        /// Only UpdateCalculateAverageForRaisingAverage copies this into
        /// RaisingAverage.CalculateAverage; the constructor just stores it.
        /// </summary>
        private bool _calculateAverageForRaisingAverage;

        /// <summary>
        /// When set, PaintDrawableElement draws nothing and HandleAdditionalDrawing skips the base
        /// drawing.
        /// </summary>
        public bool IsHidden { get; set; }
        /// <summary>
        /// Marks a stint that gathers the laps of others. It gets border width 0 from
        /// GetBorderWidth and draws a dashed rectangle in HandleAdditionalDrawing instead.
        /// </summary>
        public bool IsCombined { get; set; }

        public HHOxyLineSeries StintLineSeries { get { return _stintLineSeries; } }
        public HHOxyLineSeries StintBestFitSeries { get { return _stintBestFitSeries; } }
        public HHOxyLineSeries StintRaisingAverageSeries { get { return _stintRaisingAverageSeries; } }

		public event EventHandler GraphSeriesRefreshed;
        public event EventHandler<StintEnabledChangedEventArgs> StintEnabledChanged;

        /// <summary>
        /// Receives a forwarded copy of every lap, lap-enabled and stint message this stint
        /// handles. Null means nothing is forwarded.
        /// </summary>
        public StintAnalysisStint? CombinedStint { get; set; }

        public StintLapContainer StintLapContainer { get { return _stintLapContainer; } }
        public bool IsEnabled { get; set; } = true;
        /// <summary>
        /// Member stints of a combined stint. Their lap counts are summed when a member forwards a
        /// stint message to this stint.
        /// </summary>
        public List<StintAnalysisStint> CombinedStints { get; set; } = new List<StintAnalysisStint>();

        public StintAnalysisStint(
            StrategyOverviewCar aCar,
            Guid aStintID,
            int aStintIndex,
            Color aCarColour,
            bool aLapTimeInSeconds,
            StrategyOverviewOptions anOptions,
            bool aShowStintGraphsVsStintLapNumber,
            bool aCalculateAverageForRaisingAverage,
            double trackLength
        ) : base(aCar, aStintID, aStintIndex, aCarColour, aLapTimeInSeconds, anOptions, trackLength)
		{
            // Subscribed here so that every recalculation of the container updates this stint's
            // text caches.
            _stintLapContainer = new StintLapContainer(anOptions);
            _stintLapContainer.AverageLapTimeChanged += new EventHandler(_stintLapContainer_AverageLapTimeChanged);
            _stintLapContainer.BaseLapTimeChanged += new EventHandler(_stintLapContainer_BaseLapTimeChanged);
            _stintLapContainer.TyreDegradationChanged += new EventHandler(_stintLapContainer_TyreDegradationChanged);
            _stintLapContainer.PitLapNumberChanged += new EventHandler(_stintLapContainer_PitLapNumberChanged);

            // This runs after the base constructor, so StintIndex and DrawingColour, which
            // GetNewSeries reads, are already set.
            _stintLineSeries = GetNewSeries();
            _stintLineSeries.Title = aCar.CarID;
            // Only the series of stint index 0 appears in the legend, titled with the car ID.
            _stintLineSeries.RenderInLegend = aStintIndex == 0;

            _stintBestFitSeries = GetNewSeries();
            _stintRaisingAverageSeries = GetNewSeries();

            _showStintGraphsVsStintLapNumber = aShowStintGraphsVsStintLapNumber;
            _calculateAverageForRaisingAverage = aCalculateAverageForRaisingAverage;
        }

        /// <summary>
        /// Builds a series with circle markers, the stint's RGB colour with alpha dropped, and a
        /// dash pattern chosen by stint index. A negative index keeps the default line style.
        /// </summary>
        private HHOxyLineSeries GetNewSeries()
        {
            HHOxyLineSeries newSeries = new HHOxyLineSeries();
            if (StintIndex >= 0)
            {
                newSeries.LineStyle = LineStyles[StintIndex % LineStyles.Count()];
            }

            newSeries.Color = OxyPlot.OxyColor.FromRgb(DrawingColour.R, DrawingColour.G, DrawingColour.B);
            newSeries.MarkerType = OxyPlot.MarkerType.Circle;

            return newSeries;
        }

        /// <summary>
        /// Degradation is a regression slope rather than a time, so the signed formatter is passed
        /// for both time modes.
        /// </summary>
        private void _stintLapContainer_TyreDegradationChanged(object? sender, EventArgs e)
        {
            SetValue(_stintLapContainer.TyreDegradation, _tyreDegradationCache, FuncForDoubleToStringwithSign, FuncForDoubleToStringwithSign);
        }

        /// <summary>
        /// Base and average lap times pass both a plain number formatter and a time formatter to
        /// SetValue.
        /// </summary>
        private void _stintLapContainer_BaseLapTimeChanged(object? sender, EventArgs e)
        {
            SetValue(_stintLapContainer.BaseLapTime, _baseLapTimeCache, FuncForDoubleToString, FuncForDoubleToTimeString);
        }

        private void _stintLapContainer_AverageLapTimeChanged(object? sender, EventArgs e)
        {
            SetValue(_stintLapContainer.AverageLapTime, _averageLapTimeCache, FuncForDoubleToString, FuncForDoubleToTimeString);
        }

        /// <summary>
        /// Shows the race lap number of the stint's in-lap, as set by RefreshCalculations.
        /// </summary>
        private void _stintLapContainer_PitLapNumberChanged(object? sender, EventArgs e)
        {
            if (_stintLapContainer.PitLapNumber == double.MaxValue)
            {
                _pitLapNumberTimeCache.StringValue = "";
                return;
            }

            _pitLapNumberTimeCache.StringValue = _stintLapContainer.PitLapNumber.ToString();
        }

        /// <summary>
        /// Feeds the lap to the container and rebuilds this stint's series. It then forwards a
        /// renumbered clone to CombinedStint, which repeats the same steps for its own
        /// CombinedStint.
        /// </summary>
        public void HandleLapUIUpdateMessage(LapUIUpdateMessage aMessage, bool aRefreshAllowed)
		{
            // The container returns true on every path, so the series are rebuilt after each lap
            // message.
            if (_stintLapContainer.HandleLapUIUpdateMessage(aMessage))
            {
                RefreshGraphSeries(aRefreshAllowed);
            }

            
            // check against combined stints - also handle there
            if (CombinedStint != null )
			{
                // The clone carries the new StintLapNumber; aMessage itself is left as the caller
                // passed it.
                LapUIUpdateMessage updateMessage = (LapUIUpdateMessage)aMessage.Clone();

                // Matched by race lap number. A lap not held by this stint is numbered one past
                // the combined stint's current last lap, or 1 when that stint holds no laps yet.
                var lap = _stintLapContainer.StintLaps.Where(s => s.LapNumber == updateMessage.LapNumber).FirstOrDefault();

                if (lap != null  )
				{
                    updateMessage.StintLapNumber = lap.StintLapNumber;
                }
                else
				{
                    // Example: if the combined stint's last lap has StintLapNumber 12, the
                    // forwarded lap gets 13.
                    updateMessage.StintLapNumber = (CombinedStint.StintLapContainer.StintLaps.LastOrDefault()?.StintLapNumber ?? 0) + 1;
                }

                CombinedStint.HandleLapUIUpdateMessage(updateMessage, aRefreshAllowed);
            }
		}

        /// <summary>
        /// Updates this stint through the base method, then forwards a clone whose lap counts cover
        /// all member stints of the combined stint.
        /// </summary>
        public override void HandleStintUIUpdateMessage(StintUIUpdateMessage aMessage, StrategyOverviewOptions anOptions, string aDriverReportName, double aYCoordinate)
		{
			base.HandleStintUIUpdateMessage(aMessage, anOptions, aDriverReportName, aYCoordinate);

            // update for combined stint as well
            if (CombinedStint != null )
			{
                // StartTime is saved before the update and restored after it. This keeps the
                // combined stint's own start time instead of taking the start of whichever member
                // last reported.
                double startTime = CombinedStint.StartTime;
                StintUIUpdateMessage updateMessage = (StintUIUpdateMessage)aMessage.Clone();

                // Example: members with 10 and 14 green laps give the combined stint 24.
                updateMessage.NumberOfGreenLaps = CombinedStint.CombinedStints.Sum(s => s.NumberOfGreenLaps);
                updateMessage.TotalNumberOfLaps = CombinedStint.CombinedStints.Sum(s => s.NumberOfLaps);

                CombinedStint.HandleStintUIUpdateMessage(updateMessage, anOptions, aDriverReportName, aYCoordinate);
                CombinedStint.StartTime = startTime;
            }
		}

        /// <summary>
        /// Rebuilds the three series from the container's enabled laps. It reads the container's
        /// current fitted values and does not recalculate them.
        /// </summary>
        public void RefreshGraphSeries(bool aRefreshAllowed)
		{
            _stintLineSeries.Points.Clear();
            _stintBestFitSeries.Points.Clear();
            _stintRaisingAverageSeries.Points.Clear();

            // Cleared first so that a stint with no fit shows no formula from an earlier refresh
            // in the tracker.
            _stintBestFitSeries.TrackerFormatString = "";


            IEnumerable<StintLapV2> filteredLaps = _stintLapContainer.StintLaps.Where(x => x.Enabled );

            // Two or fewer enabled laps leave all three series empty. This matches the container's
            // rule that a fit needs more than two laps.
            if (filteredLaps.Count() <= 2)
            {
                return;
            }

            foreach (StintLapV2 lap in filteredLaps )
            {
                // Y is FuelCorrectedLapTime, which FullRefreshOfCalculations sets equal to the raw
                // LapTime.
                _stintLineSeries.Points.Add(new DataPoint(_showStintGraphsVsStintLapNumber ? lap.StintLapNumber : lap.LapNumber, lap.FuelCorrectedLapTime));
            }

            double tyreDegradation = _stintLapContainer.TyreDegradation;
            // double.MaxValue is the container's marker for "no fit".
            if (tyreDegradation != double.MaxValue)
            {
                int minLapNumber = filteredLaps.Min(x => x.LapNumber);
                int maxLapNumber = filteredLaps.Max(x => x.LapNumber);

                int minLap = filteredLaps.Min(x => _showStintGraphsVsStintLapNumber ? x.StintLapNumber : x.LapNumber);
                int maxLap = filteredLaps.Max(x => _showStintGraphsVsStintLapNumber ? x.StintLapNumber : x.LapNumber);

                // BaseLapTime is intercept + gradient, the fitted time at stint lap 1, so
                // subtracting the degradation gives back the intercept.
                double baseLapTime = _stintLapContainer.BaseLapTime - tyreDegradation;
                
                // The fit used stint lap numbers, so race lap numbers are turned into stint lap
                // numbers by subtracting the first enabled lap's offset. Example: a first lap of
                // race lap 11 and stint lap 1 gives offset 10. Race laps 11 and 20 then give
                // degradation × 1 + intercept and degradation × 10 + intercept.
                double yIntMinLap = tyreDegradation * (minLapNumber - (filteredLaps.First().LapNumber - filteredLaps.First().StintLapNumber)) + baseLapTime;
                double yIntMaxLap = tyreDegradation * (maxLapNumber - (filteredLaps.First().LapNumber - filteredLaps.First().StintLapNumber)) + baseLapTime;

                // The line's two ends sit on the X axis chosen by
                // _showStintGraphsVsStintLapNumber, while Y comes from the fit.
                _stintBestFitSeries.Points.Add(new DataPoint(minLap, yIntMinLap));
                _stintBestFitSeries.Points.Add(new DataPoint(maxLap, yIntMaxLap));

                string formatString = $"Laptime degradation = {tyreDegradation:F3}x + {baseLapTime:F2}";

                // OxyPlot tracker placeholders 0 to 4 hold the series title, X axis title, X
                // value, Y axis title and Y value. The fit formula is appended below them.
                _stintBestFitSeries.TrackerFormatString = "{0}\n{1}: {2:F2}\n{3}: {4:F2}\n" + formatString;
            }

            // Raising-average points are plotted by index at X = 1, 2, 3 and so on, whichever axis
            // mode is set.
            for ( int i = 0; i < _stintLapContainer.RaisingAverage.RaisingAverageData.Count; i++ )
			{
                _stintRaisingAverageSeries.Points.Add(new DataPoint(i + 1, _stintLapContainer.RaisingAverage.RaisingAverageData[i]));
            }

            // Only the lap series is notified here. Callers passing false, such as the Update
            // methods below, leave the redraw to a later OnSeriesUpdated call.
            if (aRefreshAllowed)
            {
                _stintLineSeries.OnSeriesUpdated();
            }
        }

        /// <summary>
        /// Returns a container built over a new list of StintLapV2.Clone() results, with its own
        /// raising average and no event subscribers.
        /// </summary>
        public StintLapContainer GetIndependentStintLapContainer()
		{
            return _stintLapContainer.Clone();
		}

        /// <summary>
        /// Applies the enable flag here and, through the same method, on each stint along the
        /// CombinedStint chain. The series are not rebuilt here; that waits for RefreshGraphSeries
        /// or UpdateStintCalculations.
        /// </summary>
        public void HandleLapEnabledUIUpdateMessage(LapEnabledUIUpdateMessage aMessage)
		{
            _stintLapContainer.HandleLapEnabledUIUpdateMessage(aMessage);

            // update for combined stint as well
            if (CombinedStint != null)
            {
                CombinedStint.HandleLapEnabledUIUpdateMessage(aMessage);
            }
        }

		/// <summary>
		/// Parameter names must match these strings exactly; any other name falls through to the
		/// base caches.
		/// </summary>
		public override IStringDrawerCache GetStringDrawerCacheForParameter(string aParamName)
		{
			switch (aParamName)
			{
				case "Tyre Degradation":
					return _tyreDegradationCache;
				case "Base Lap Time":
					return _baseLapTimeCache;
				case "Enhanced Average":
					return _averageLapTimeCache;
                case "Pit Stop Lap Number":
                    return _pitLapNumberTimeCache;
				default:
					return base.GetStringDrawerCacheForParameter(aParamName);
			}
		}

		/// <summary>
		/// Returns without work while the container is null, which is the case before the
		/// constructor body assigns it.
		/// </summary>
		protected override void UpdateStringCacheTimeFormat(bool anIsInSeconds)
		{
            if ( _stintLapContainer == null )
            {
                return;
            }

			// The pit lap number is a plain number with no time form, so it is not reformatted
			// here.
			base.UpdateStringCacheTimeFormat(anIsInSeconds);

            UpdateTimeInSeconds(_baseLapTimeCache, _stintLapContainer.BaseLapTime, FuncForDoubleToString, FuncForDoubleToTimeString);
			UpdateTimeInSeconds(_averageLapTimeCache, _stintLapContainer.AverageLapTime, FuncForDoubleToString, FuncForDoubleToTimeString);
            UpdateTimeInSeconds(_tyreDegradationCache, _stintLapContainer.TyreDegradation, FuncForDoubleToStringwithSign, FuncForDoubleToStringwithSign);
		}	

		/// <summary>
		/// Combined stints get 0 because they draw their own dashed border. A disabled car forces
		/// 1. Otherwise the width is 2 when this stint is enabled and 1 when not. OwningCar must be
		/// a StintAnalysisCar, or the cast throws.
		/// </summary>
		protected override float GetBorderWidth()
		{
            if ( IsCombined )
            {
                return 0f;
            }

			if (!((StintAnalysisCar)OwningCar).IsEnabled)
            {
                return 1f;
			}
			
			return IsEnabled ? 2 : 1;
		}

		/// <summary>
		/// A left double-click toggles whether the stint counts. The event is raised first, then
		/// the three series are shown or hidden and notified.
		/// </summary>
		public override void HandleDoubleClick(MouseEventArgs e)
		{
			if (e.Button != MouseButtons.Left)
			{
				return;
			}

			IsEnabled = !IsEnabled;
			
            StintEnabledChanged?.Invoke(this, new StintEnabledChangedEventArgs(this, IsEnabled));

            SetSeriesVisibility(IsEnabled);

			_stintLineSeries.OnSeriesUpdated();
			_stintBestFitSeries.OnSeriesUpdated();
			_stintRaisingAverageSeries.OnSeriesUpdated();
		}

        public void SetSeriesVisibility(bool anIsVisible)
        {
            _stintBestFitSeries.IsVisible = anIsVisible;
            _stintLineSeries.IsVisible = anIsVisible;
            _stintRaisingAverageSeries.IsVisible = anIsVisible;
        }

		public void OnSeriesUpdated()
		{
			_stintLineSeries.OnSeriesUpdated();
			_stintBestFitSeries.OnSeriesUpdated();
			_stintRaisingAverageSeries.OnSeriesUpdated();
		}

        /// <summary>
        /// Recomputes the fit and raising average from the current laps, then rebuilds the series
        /// without notifying the plot.
        /// </summary>
        public void UpdateStintCalculations()
        {
            _stintLapContainer.FullRefreshOfCalculations();

            RefreshGraphSeries(false);
        }

        public void UpdateShowStintGraphsVsStintLapNumber(bool aShowStintGraphsVsStintLapNumber)
        {
            _showStintGraphsVsStintLapNumber = aShowStintGraphsVsStintLapNumber;

            RefreshGraphSeries(false);
        }

        /// <summary>
        /// Pushes the setting into the raising average and recomputes its list before rebuilding
        /// the series.
        /// </summary>
        public void UpdateCalculateAverageForRaisingAverage(bool aCalculateAverageForRaisingAverage)
        {
            _calculateAverageForRaisingAverage = aCalculateAverageForRaisingAverage;
            _stintLapContainer.RaisingAverage.CalculateAverage = _calculateAverageForRaisingAverage;
            _stintLapContainer.RaisingAverage.UpdateRaisingAverageList();

            RefreshGraphSeries(false);
        }

        public override void PaintDrawableElement(Graphics g, StrategyOverviewOptions anOptions)
        {
            if ( IsHidden )
            {
                return;
            }

            base.PaintDrawableElement(g, anOptions);
        }

        protected override void HandleAdditionalDrawing(Graphics g, Color aTextColour, StrategyOverviewOptions anOptions)
        {
            if (!IsHidden)
            {
                base.HandleAdditionalDrawing(g, aTextColour, anOptions);
            }

            // This check runs even when the stint is hidden, so a combined stint still shows its
            // dashed outline.
            if ( IsCombined )
            {
                Color borderColour = GetBorderColour(anOptions);
                // Alpha is forced to 255 so the dashed outline is opaque, whatever alpha the
                // border colour carries.
                Color solidBorder = Color.FromArgb(255, borderColour.R, borderColour.G, borderColour.B);

                int borderWidth = 2;
				// Uses the same rule GetBorderWidth applies to non-combined stints: 1 if this
				// stint or its car is disabled, otherwise 2.
				if (!IsEnabled || !((StintAnalysisCar)OwningCar).IsEnabled)
				{
					borderWidth = 1;
				}
				
				using (Pen pen = new Pen(solidBorder, borderWidth))
                {
                    pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;
                    g.DrawRectangle(pen, LeftMostCoordinate, TopMostCoordinate, Width, Height);
                }
            }
        }

        /// <summary>
        /// Flags the four caches so their text is measured again for the new width.
        /// </summary>
        protected override void HandleElementWidthChanged()
        {
            base.HandleElementWidthChanged();

            _tyreDegradationCache.RecalculationRequired = true;
			_baseLapTimeCache.RecalculationRequired = true;
			_averageLapTimeCache.RecalculationRequired = true;
			_pitLapNumberTimeCache.RecalculationRequired = true;
		}
	}
}
