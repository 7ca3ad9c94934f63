/*
 * Plots the gap to a reference strategy against degradation, with one line series for each result
 * item. The constructor builds the chart, places it in the first cell of the layout panel and then
 * fills it. Each series takes its colour from the strategy colour. Its title and dash style depend
 * on the series already on the chart, so the order in which results arrive sets which line gets
 * which name and style.
 */
using BeldeVel.Core.NETStandard.Graphing;
using BrivoVik.WinFormsControls;
using BrivoVik.WinFormsControls.Graphing;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Legends;
using OxyPlot.Series;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace BrivoVik.StrategySimulation.Planner
{
    public partial class PlannerSensitivityForm : BaseHHForm
    {
        /// <summary>
        /// The chart is created in the constructor and must exist before UpdateGraph runs.
        /// </summary>
        private RennoFen _sensitivityPlot { get; set; }

        public PlannerSensitivityForm(List<DegradationResultItem> resultsLookUp)
        {
            InitializeComponent();

            _sensitivityPlot = new RennoFen();
            _sensitivityPlot.Dock = System.Windows.Forms.DockStyle.Fill;
            _sensitivityPlot.ChartTitle = "Gap to reference strategy";
            _sensitivityPlot.XAxisTitle = "Degradation";
            _sensitivityPlot.YAxisTitle = "Gap to reference [s]";
            _sensitivityPlot.XAxis.PositionAtZeroCrossing = true;
            _sensitivityPlot.PlotModel.Legends[0].LegendPosition = LegendPosition.LeftTop;
            mainLayoutPanel.Controls.Add(_sensitivityPlot, 0, 0);

            UpdateGraph(resultsLookUp);
        }

        private void UpdateGraph(List<DegradationResultItem> resultsLookUp)
        {
            foreach (var result in resultsLookUp)
            {
                // The new series is named and styled before it is added, so the counts in
                // GetSeriesNameFromCar and GetLineStyle cover only earlier series.
                var series = GetNewSeries(result.StrategyColor, result.CarId);
                _sensitivityPlot.AddSeries(series);

                // Each key becomes an x value (degradation) and each value becomes a y value
                // (gap), added in the order the lookup enumerates them.
                foreach (var kvp in result.GapLookUp)
                {
                    series.Points.Add(new OxyPlot.DataPoint(kvp.Key, kvp.Value));
                }
            }
            // The chart is refreshed once, after every series has been added.
            _sensitivityPlot.Refresh();
        }

        private HHOxyLineSeries GetNewSeries(System.Drawing.Color strategyColor, string carId)
        {
            var color = OxyPlotHelpers.GetOxyColor(strategyColor);
            var series = new HHOxyLineSeries { Color = color, StrokeThickness = 2 };
            series.Title = GetSeriesNameFromCar(carId);
            series.LineStyle = GetLineStyle(color);
            return series;
        }

        private string GetSeriesNameFromCar(string carId)
        {
            // The title must match carId exactly, so the first series for car "C1" is titled "C1"
            // and the second is titled "C1-1".
            var seriesN = _sensitivityPlot.PlotModel.Series.Cast<HHOxyLineSeries>().Where(x => x.Title == carId);
            if (seriesN.Count() > 0)
            {
                return carId + "-" + seriesN.Count().ToString();
            }
            return carId;
        }

        private LineStyle GetLineStyle(OxyColor color)
        {
            // The style depends on how many earlier series share the colour: none gives Solid, one
            // gives Dash, up to five gives LongDash, and six or more falls back to Solid.
            var seriesN = _sensitivityPlot.PlotModel.Series.Cast<HHOxyLineSeries>().Where(x => x.Color == color);
            if (seriesN.Count() == 1)
            {
                return LineStyle.Dash;
            }
            else if (seriesN.Count() == 2)
            {
                return LineStyle.DashDot;
            }
            else if (seriesN.Count() == 3)
            {
                return LineStyle.DashDashDot;
            }
            else if (seriesN.Count() == 4)
            {
                return LineStyle.DashDashDotDot;
            }
            else if (seriesN.Count() == 5)
            {
                return LineStyle.LongDash;
            }
            return LineStyle.Solid;
        }
    }
}
