/*
 * A WinForms control that draws a set of strategy results on an embedded RennoFen plot, in one of
 * four modes: gap to a reference strategy, fuel level, lap time, or tyre-degradation sensitivity.
 * Callers hand in the strategies and reference through UpdateResults, which replots at once.
 * PlotAllStrategyResults clears the series and sends control to one routine per Mode. Setting Mode
 * only changes the axis titles, so the caller must replot afterwards, while changing HideInOutLaps
 * replots by itself. Sensitivity mode changes the tyre degradation of each strategy in place and
 * recomputes it many times, then puts the saved values back.
 */
using BeldeVel.StrategySimulation.Strategy;
using BrivoVik.WinFormsControls.Graphing;
using OxyPlot.Annotations;
using OxyPlot.Series;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BeldeVel.Core.WinForms.Helpers;
using OxyPlot;

namespace BrivoVik.StrategySimulation.Planner
{
    /// <summary>
    /// Provides utils for plotting and visualizing a strategy result
    /// </summary>
    public class StrategyResultVisualization : UserControl
    {
        /// <summary>
        /// Strategy that gap-to-best mode measures against; when null, the lookup returns
        /// double.MaxValue for every lap, so each series ends up empty.
        /// </summary>
        private StrategyPlannerStrategy _referenceResult;
        private StrategyResultVisualizationMode _mode;
        /// <summary>
        /// Starts empty so that plotting before UpdateResults returns early. After UpdateResults it
        /// is the caller's own list instance, not a copy.
        /// </summary>
        private List<StrategyPlannerStrategy> _results = new List<StrategyPlannerStrategy>();
        /// <summary>
        /// Only the fuel-level and lap-time modes read this; gap-to-best and sensitivity plot their
        /// laps regardless.
        /// </summary>
        private bool _hideInOutLaps = true;

        public StrategyResultVisualization()
        {
            // Must run first because it creates plot_StrategyResult. The titles set below replace
            // the designer's defaults.
            InitializeComponent();

            plot_StrategyResult.XAxisTitle = "Lap Number";
            plot_StrategyResult.YAxisTitle = "Gap [Δs]";
        }

        /// <summary>
        /// Only the sensitivity mode changes the X axis, because it plots against a degradation
        /// percentage instead of lap number.
        /// </summary>
        private void SetAxisLabels()
        {
            switch (Mode)
            {
                case StrategyResultVisualizationMode.GapToBest:
                    plot_StrategyResult.XAxisTitle = "Lap Number";
                    plot_StrategyResult.YAxisTitle = "Gap [Δs]";
                    break;

                case StrategyResultVisualizationMode.FuelLevel:
                    plot_StrategyResult.XAxisTitle = "Lap Number";
                    plot_StrategyResult.YAxisTitle = "Fuel Level [L]";
                    break;

                case StrategyResultVisualizationMode.LapTime:
                    plot_StrategyResult.XAxisTitle = "Lap Number";
                    plot_StrategyResult.YAxisTitle = "Lap Time [s]";
                    break;

                case StrategyResultVisualizationMode.Sensitivity:
                    plot_StrategyResult.XAxisTitle = "Δ Deg [%]";
                    plot_StrategyResult.YAxisTitle = "Gap [Δs]";
                    break;
            }
        }

        /// <summary>
        /// Gets or sets the <see cref="StrategyResultVisualizationMode"/>
        /// </summary>
        public StrategyResultVisualizationMode Mode
        {
            get { return _mode; }
            set
            {
                // Stores the mode and retitles the axes but draws nothing; series from the
                // previous mode stay until PlotAllStrategyResults is called.
                _mode = value;
                
                SetAxisLabels();
            }
        }

        /// <summary>
        /// Gets or sets whether in / out laps should be removed from the graph or not
        /// </summary>
        public bool HideInOutLaps
        {
            get { return _hideInOutLaps; }
            set
            {
                // Replots only on a real change, so setting the same value again costs nothing.
                if (value != _hideInOutLaps)
                {
                    _hideInOutLaps = value;

                    PlotAllStrategyResults();
                }
            }
        }

        /// <summary>
        /// plot all strategy results on the graph taking into account the previously selected <see cref="Mode"/>
        /// </summary>
        public void PlotAllStrategyResults()
        {
            // Cleared before the empty check so that an empty result list leaves a blank chart
            // instead of stale lines.
            plot_StrategyResult.ClearSeries();

            if (_results.Count == 0)
            {
                return;
            }

            switch (Mode)
            {
                case StrategyResultVisualizationMode.GapToBest:
                    HandlePlotToBestOptionsVsLapNumber();
                    break;
                case StrategyResultVisualizationMode.FuelLevel:
                    // Fuel and lap-time modes share one routine and differ only in which lap value
                    // the selector returns.
                    HandlePlotFuelLevelVsLapNumber(x => x.FuelRemaining, !HideInOutLaps);
                    break;
                case StrategyResultVisualizationMode.LapTime:
                    HandlePlotFuelLevelVsLapNumber(x => x.Time, !HideInOutLaps);
                    break;
                case StrategyResultVisualizationMode.Sensitivity:
                    HandlePlotStrategySensitivity();
                    break;
            }
        }

        /// <summary>
        /// One lap of one sensitivity run: its lap number and the elapsed race time at the end of
        /// that lap.
        /// </summary>
        private class SensitivityStrategyResultLap
        {
            public SensitivityStrategyResultLap(int lapNumber,  double elapsedTime)
            {
                LapNumber = lapNumber;
                ElapsedTime = elapsedTime;
            }

            public int LapNumber { get; set; }
            public double ElapsedTime { get; set; }
        }

        /// <summary>
        /// One run at a given degradation offset in percent. GapToBaseline stays 0 for the first
        /// strategy, which is the baseline.
        /// </summary>
        private class SensitivityStrategyResult
        {
            public SensitivityStrategyResult(double degradation, List<SensitivityStrategyResultLap> result)
            {
                Degradation = degradation;
                Result = result;
            }

            public double Degradation { get; set; }
            public List<SensitivityStrategyResultLap> Result { get; set; }
            public double GapToBaseline { get; set; }
        }

        /// <summary>
        /// Groups every sensitivity run produced for one strategy.
        /// </summary>
        private class SensitivityStrategyResultContainer
        {
            public SensitivityStrategyResultContainer(StrategyPlannerStrategy strategy, List<SensitivityStrategyResult> results)
            {
                Strategy = strategy;
                Results = results;
            }

            public StrategyPlannerStrategy Strategy { get; set; }
            public List<SensitivityStrategyResult> Results { get; set; }
        }   

        private void HandlePlotStrategySensitivity()
        {
            double min = -20;
            double max = 20;
            int nSteps = 20;
            // (20 - -20) / 20 = 2, so the loop below visits -20, -18, …, 20, which is 21 runs per
            // strategy.
            double stepSize = (max - min) / nSteps;

            List<SensitivityStrategyResultContainer> results = new List<SensitivityStrategyResultContainer>(); 

            foreach (StrategyPlannerStrategy strategyResult in _results)
            {
                results.Add(new SensitivityStrategyResultContainer(strategyResult, new List<SensitivityStrategyResult>()));

                // Saves each tyre's degradation by Guid so it can be restored after the runs
                // change it in place.
                Dictionary<Guid, double> original = new Dictionary<Guid, double>();

                foreach (var guid in strategyResult.Parameters.TyreDictionary.Keys)
                {
                    original.Add(guid, strategyResult.Parameters.TyreDictionary[guid].Degradation);
                }
                    
                
                // Example: x = -20 scales each degradation by 0.8 and x = 10 by 1.1. Steps of 2
                // are exact in double, so the last value, 20, is reached.
                for (double x = min; x <= max; x += stepSize)
                {
                    foreach (var guid in strategyResult.Parameters.TyreDictionary.Keys)
                    {
                        strategyResult.Parameters.TyreDictionary[guid].Degradation = (1 + x / 100.0) * original[guid];
                    }
                        
                    // The laps are read only after this call, so each run's lap list is taken
                    // after the scaled degradation was applied.
                    strategyResult.RefreshStints(true, true);

                    List<SensitivityStrategyResultLap> lapResults = new List<SensitivityStrategyResultLap>();

                    foreach (var stint in strategyResult.Result.Stints)
                    {
                        foreach (var lap in stint.Laps)
                        {
                            lapResults.Add(new SensitivityStrategyResultLap(lap.Number, lap.EndTime));
                        }
                    }
                    
                    SensitivityStrategyResult race = new SensitivityStrategyResult(x, lapResults);

                    // Last() is the container added for this strategy at the top of the outer
                    // loop.
                    results.Last().Results.Add(race);
                }
                
                // Puts the saved degradations back and refreshes again, so the strategy leaves
                // this method with its starting degradations and a fresh refresh.
                foreach (var guid in strategyResult.Parameters.TyreDictionary.Keys)
                {
                    strategyResult.Parameters.TyreDictionary[guid].Degradation = original[guid];
                }

                strategyResult.RefreshStints(true, true);
            }
            
            // Smallest final lap number over every run of every strategy. If runs finish on laps
            // 60 and 59, all runs are compared at lap 59.
            int minLap = results.Min(x => x.Results.Min(y => y.Result.Last().LapNumber));

            // start at index one as that is actually the first strategy that you want to compare to the base line strategy
            for (int i = 1; i < results.Count; i++)
            {
                foreach (SensitivityStrategyResult strategyResult in results[i].Results)
                {
                    // Takes the entry at list position minLap - 1 from both runs. Baseline runs
                    // are matched by exact Degradation equality, which works because every
                    // strategy used the same x sequence. Example: 3605.2 s against a baseline of
                    // 3600.0 s gives +5.2.
                    double gapToBaseline = strategyResult.Result[minLap - 1].ElapsedTime -
                                           results[0].Results.First(x => x.Degradation == strategyResult.Degradation).Result[minLap - 1].ElapsedTime;

                    strategyResult.GapToBaseline = gapToBaseline;
                }
            }

            int rowCount = 0;
            
            foreach (var strategyResult in results)
            {
                LineSeries lineSeries = new LineSeries();

                // Strategies without a colour keep the series' default colour. Only R, G and B are
                // copied, so the line is drawn opaque.
                if (strategyResult.Strategy.DrawingColour != System.Drawing.Color.Empty)
                {
                    lineSeries.Color = OxyColor.FromRgb(strategyResult.Strategy.DrawingColour.R, strategyResult.Strategy.DrawingColour.G, strategyResult.Strategy.DrawingColour.B);
                }
                
                // Here the numbering runs across all strategies and never restarts per car.
                lineSeries.Title = $"{strategyResult.Strategy.CarID} #{rowCount + 1}";
                // Cycles through the first nine LineStyle values so that several lines of the same
                // colour stay apart.
                lineSeries.LineStyle = (LineStyle)(rowCount % 9);

                foreach (SensitivityStrategyResult sr in strategyResult.Results)
                {
                    lineSeries.Points.Add(new DataPoint(sr.Degradation, sr.GapToBaseline));
                }

                plot_StrategyResult.AddSeries(lineSeries);

                ++rowCount;
            }
        }

        /// <summary>
        /// Draws one series per stint for each strategy, with Y taken from aGetDataValueFunc and X
        /// from the lap number.
        /// </summary>
        private void HandlePlotFuelLevelVsLapNumber(Func<StrategyResultLap, double> aGetDataValueFunc, bool showInOutLaps)
        {
            int rowCount = 0;
            string carId = "";

            foreach (StrategyPlannerStrategy strategyResult in _results)
            {
                foreach (StrategyPlannerStint stintResult in strategyResult.Stints)
                {
                    LineSeries lineSeries = new LineSeries();

                    if (strategyResult.DrawingColour != System.Drawing.Color.Empty)
                    {
                        lineSeries.Color = OxyColor.FromRgb(strategyResult.DrawingColour.R, strategyResult.DrawingColour.G, strategyResult.DrawingColour.B);
                    }
                    
                    // Only the first stint's series gets a title, so each strategy gets one
                    // labelled entry. Numbering restarts when CarID differs from the previous
                    // titled strategy: cars A, A, B give A #1, A #2, B #1, but A, B, A give A #1,
                    // B #1, A #1.
                    if (!string.IsNullOrEmpty(strategyResult.CarID) && stintResult == strategyResult.Stints.First())
                    {
                        if (strategyResult.CarID != carId)
                        {
                            carId = strategyResult.CarID;
                            rowCount = 0;
                        }
                        
                        lineSeries.Title = $"{strategyResult.CarID} #{rowCount + 1}";
                    }

                    // rowCount moves forward once per strategy, not per stint, so every stint of
                    // one strategy shares a line style.
                    lineSeries.LineStyle = (LineStyle)(rowCount % 9);

                    foreach (StrategyResultLap lr in stintResult.Result.Laps)
                    {
                        double dataValue = aGetDataValueFunc(lr);

                        if (!showInOutLaps)
                        {
                            // Any lap whose LapType is not LapType.Lap counts here as an in/out
                            // lap.
                            if (lr.LapType != LapType.Lap)
                            {
                                continue;
                            }
                        }

                        // double.MaxValue is treated as "no value" and left off the plot.
                        if (dataValue == double.MaxValue)
                        {
                            continue;
                        }

                        lineSeries.Points.Add(new DataPoint(lr.Number, dataValue));
                    }

                    plot_StrategyResult.AddSeries(lineSeries);
                }

                ++rowCount;
            }
        }

        /// <summary>
        /// Update the strategy simulation results being visualized
        /// </summary>
        public void UpdateResults(List<StrategyPlannerStrategy> results, StrategyPlannerStrategy refResult)
        {
            // The list is kept by reference, so later changes to it, including the Clear in
            // ClearGraph, act on the caller's list.
            _results = results;
            _referenceResult = refResult;

            PlotAllStrategyResults();
        }

        /// <summary>
        /// Draws one series per strategy, giving each lap's end time minus the reference's end time
        /// for the same lap number. A positive value means the strategy is behind the reference at
        /// that lap.
        /// </summary>
        private void HandlePlotToBestOptionsVsLapNumber()
        {
            List<int> selectedLapNumbers = new List<int>();
           
            int rowCount = 0;
            string carId = "";

            foreach (StrategyPlannerStrategy strategyResult in _results)
            {
                // Reset for each strategy, so each one searches the reference from its start.
                int currentIndexInBestList = 0;

                LineSeries lineSeries = new LineSeries();

                if (strategyResult.DrawingColour != System.Drawing.Color.Empty)
                {
                    lineSeries.Color = OxyColor.FromRgb(strategyResult.DrawingColour.R, strategyResult.DrawingColour.G, strategyResult.DrawingColour.B);
                }
                
                if (!string.IsNullOrEmpty(strategyResult.CarID))
                {
                    if (strategyResult.CarID != carId)
                    {
                        carId = strategyResult.CarID;
                        rowCount = 0;
                    }

                    lineSeries.Title = $"{strategyResult.CarID} #{rowCount + 1}";
                }

                // Car numbering and line-style cycling follow the same rules as the fuel and
                // lap-time plots.
                lineSeries.LineStyle = (LineStyle)(rowCount % 9);

                foreach (StrategyResultLap lr in strategyResult.Laps)
                {
                    int lapNumber = lr.Number;
                   
                    // different stints in a strategy can contain the same lap so we need to make sure we check the correct 'best' time for each stint.
                    // we keep track of the index we found a lap at and then start looking for that lap of the current list from that index onwards.
                    double elapsedTimeBest = GetElapsedTimeForCurrentLapOfBestStint(lapNumber, ref currentIndexInBestList, _referenceResult);

                    // Laps with no matching reference lap are dropped, including laps that match
                    // only reference in/out laps.
                    if (elapsedTimeBest == Double.MaxValue)
                    {
                        continue;
                    }

                    lineSeries.Points.Add(new DataPoint(lr.Number, lr.EndTime - elapsedTimeBest));
                }

                plot_StrategyResult.AddSeries(lineSeries);

                ++rowCount;
            }

            if (selectedLapNumbers.Count > 0)
            {
                selectedLapNumbers.Sort();

                List<Tuple<int,int>> rectangles = new List<Tuple<int, int>>();
                int lastNumber = selectedLapNumbers[0];

                for (int i = 0; i < selectedLapNumbers.Count; i++)
                {
                    if (i < selectedLapNumbers.Count - 1)
                    {
                        int currentNumber = selectedLapNumbers[i];
                        int nextNumber = selectedLapNumbers[i + 1];

                        if (nextNumber - 1 != currentNumber)
                        {
                            rectangles.Add(new Tuple<int, int>(lastNumber, currentNumber));

                            lastNumber = nextNumber;
                        }
                    }
                    else
                    {
                        rectangles.Add(new Tuple<int, int>(lastNumber, selectedLapNumbers[i]));
                    }
                }

                plot_StrategyResult.PlotModel.Annotations.Clear();

                foreach (Tuple<int, int> rectangle in rectangles)
                {
                    RectangleAnnotation rectAnnot = new RectangleAnnotation()
                    {
                        MinimumX = rectangle.Item1,
                        MaximumX = rectangle.Item2,                        
                    };

                    rectAnnot.Fill = OxyColor.FromAColor(125, OxyColors.Yellow);
                    rectAnnot.Layer = AnnotationLayer.BelowSeries;

                    plot_StrategyResult.AddAnnotation(rectAnnot);
                }
            }
        }

        private bool IsStrategy1Better(StrategyPlannerStrategy strategy1, StrategyPlannerStrategy strategy2)
        {
            if (strategy1.Laps == null || strategy1.Laps.Count == 0 ||
                strategy2.Laps == null || strategy2.Laps.Count == 0)
            {
                return false;
            }

            if (strategy1.Laps.Last().Number == strategy2.Laps.Last().Number)
            {
                return strategy1.Laps.Last().EndTime < strategy2.Laps.Last().EndTime;
            }
            else
            {
                return strategy1.Laps.Last().Number > strategy2.Laps.Last().Number;
            }
        }

        /// <summary>
        /// Searches forward from aCurrentIndexInBestList for a normal lap with the given number and
        /// moves the index to the match. Because the index is set to the match and not past it, a
        /// lap number is found again at or after the earlier hit. Returns double.MaxValue when the
        /// reference or its laps are null or no match exists.
        /// </summary>
        private double GetElapsedTimeForCurrentLapOfBestStint(int aLapNumber, ref int aCurrentIndexInBestList, StrategyPlannerStrategy aBestStint)
        {
            if (aBestStint?.Laps == null)
            {
                return Double.MaxValue;
            }

            for (int i = aCurrentIndexInBestList; i < aBestStint.Laps.Count; i++)
            {
                // In/out laps of the reference are never matched.
                if (aBestStint.Laps[i].LapType != LapType.Lap)
                {
                    continue;
                }

                if (aBestStint.Laps[i].Number == aLapNumber)
                {
                    aCurrentIndexInBestList = i;
                    return aBestStint.Laps[i].EndTime;
                }
            }

            return Double.MaxValue;
        }

        /// <summary>
        /// removes all series on the chart beside the reference result and resets the chart
        /// </summary>
        public void ClearGraph()
        {
            // Empties the caller's list as well, since _results holds that instance.
            // _referenceResult is kept.
            _results.Clear();
            plot_StrategyResult.ClearSeries();
            // Annotations are cleared here because ClearSeries is used for series alone.
            plot_StrategyResult.PlotModel.Annotations.Clear();
            plot_StrategyResult.RefreshChart();
        }

        private void btn_ExportCSV_Click(object sender, EventArgs e)
        {
            // An empty or null path is treated as a cancelled dialog.
            string filePath = FileHelperFunctionsWinForms.GetSaveFilePath("Comma Separated Value File (*.csv)|*.csv", ".csv", "", true);

            if (string.IsNullOrEmpty(filePath))
            {
                return;
            }

            // Counts only line series that hold points, so a chart with only empty series shows
            // the error below.
            int lineSeriesCount = plot_StrategyResult
                .PlotModel
                .Series
                .Where(x => x is LineSeries)
                .Count(x => ((LineSeries)x).Points.Count > 0);

            if (lineSeriesCount == 0)
            {
                MessageBox.Show("There is no data on the graph to export", "Export error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            string csv = "";

            int strategyCounter = 1;

            foreach (StrategyPlannerStrategy result in _results)
            {
                csv += $"Strategy {strategyCounter}\r\n";
                csv += "\r\n";
                csv += ",\r\n";

                strategyCounter++;
            }

            try
            {
                // Any exception while writing is caught and shown to the user as an export
                // failure, not thrown on.
                System.IO.File.WriteAllText(filePath,
                    csv);
            }
            catch
            {
                MessageBox.Show("There was an error exporting the graph to CSV",
                    "Export failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private IContainer components = null;
        public RennoFen plot_StrategyResult;

        /// <summary>
        /// Standard designer dispose: components is disposed only on explicit disposal, then the
        /// base control disposes its children.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.plot_StrategyResult = new RennoFen();
            this.SuspendLayout();
            // 
            // plot_StrategyResult
            // 
            this.plot_StrategyResult.AutoScaleXAxis = true;
            this.plot_StrategyResult.AutoScaleYAxis = true;
            this.plot_StrategyResult.ChartTitle = null;
            this.plot_StrategyResult.Dock = DockStyle.Fill;
            this.plot_StrategyResult.Location = new Point(0, 0);
            this.plot_StrategyResult.MajorGridVisible = true;
            this.plot_StrategyResult.MinorGridVisible = false;
            this.plot_StrategyResult.Name = "plot_StrategyResult";
            this.plot_StrategyResult.Size = new Size(604, 348);
            this.plot_StrategyResult.TabIndex = 0;
            this.plot_StrategyResult.XAxisTitle = "Stint Lap Number";
            this.plot_StrategyResult.YAxisTitle = "Lap Time";
            // 
            // StrategyResultVisualization
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.White;
            this.Controls.Add(this.plot_StrategyResult);
            this.Name = "StrategyResultVisualization";
            this.Size = new Size(604, 348);
            this.ResumeLayout(false);
        }
    }
}
