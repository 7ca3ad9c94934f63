/*
 * Holds one car's gap-graph data: its recorded and estimated laps and a set of OxyPlot line
 * series, all coloured from the car's colour. The constructor builds the main series plus dashed
 * projection, full-fuel, tyres-and-fuel and fuel-projection series, while custom ghost series are
 * created later, one per name, on request. UpdateCarSeriesAppeareance restyles only the main
 * series and reports whether anything changed, whereas a colour change on the base class recolours
 * every series. Dispose empties the lap lists and all series points but keeps the series objects
 * and their styling.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using BeldeVel.Core.NETStandard.Enums;
using BeldeVel.Core.NETStandard.Graphing;
using static BeldeVel.ReportGeneration.Globals;
using BrivoVik.Core;
using BrivoVik.WinFormsControls.ElementConfiguration;
using OxyPlot;
using OxyPlot.Series;

namespace BrivoVik.WinFormsControls.Graphing
{
    public class GapGraphCarItem : BaseUICar
    {
        /// <summary>
        /// Custom ghosts cycle through these six styles: GetOrCreateCustomGhostSeries maps a style
        /// index by absolute value modulo the length, so 7 and -7 both give 1, which is
        /// DashDashDot.
        /// </summary>
        private static readonly LineStyle[] GhostLineStyles = { LineStyle.Dot, LineStyle.DashDashDot, LineStyle.Dash, LineStyle.DashDot, LineStyle.LongDash, LineStyle.LongDashDot };

        public List<GapGraphLapItem> Laps { get; }
        public HHOxyLineSeries Series { get; set; }
        public HHOxyLineSeries EstimatedRaceSeries { get; set; }
        public List<GapGraphLapItem> EstimatedLaps { get; }
        /// <summary>
        /// Defaults to double.MaxValue until a value is assigned; EnergyRefillTime uses the same
        /// default.
        /// </summary>
        public double AvgLapTime { get; set; } = double.MaxValue;
        public HHOxyLineSeries FuelGhostSeries { get; set; }          // Dotted line
        public HHOxyLineSeries TyreFuelGhostSeries { get; set; }      // Dash-dash-dot line
        public double EnergyRefillTime { get; set; } = double.MaxValue;
        public HHOxyLineSeries ProjectedFuelSeries { get; set; } // Thin fuel projection line
        /// <summary>
        /// Null until a position is set, separately for overall and class standings.
        /// </summary>
        public int? OverallPosition { get; set; }
        public int? ClassPosition { get; set; }

        // Custom ghost lines – one per ghost name
        public Dictionary<string, HHOxyLineSeries> CustomGhostSeries { get; } = new Dictionary<string, HHOxyLineSeries>();

        // Marker size last applied to the main series
        public int BaseMarkerSize { get; set; } = 3;

        /// <summary>
        /// The car ID is passed to the base for both of its first two arguments, and the main
        /// series is styled through the same method used for later restyling.
        /// </summary>
        public GapGraphCarItem(string aCarID, Color aCarColour, string aCategoryID, string aTyreManufacturerID, eDashStyle lineStyle, int lineWidth, int markerSize, eMarkerStyle markerStyle, Color markerColor) : base(aCarID, aCarID, aCarColour, aCategoryID, aTyreManufacturerID)
        {
            Series = new HHOxyLineSeries();
            Series.Title = CarID;
            // In OxyPlot's line series tracker, {0} is the series title and {1}/{2}, {3}/{4} are
            // the X and Y axis titles with their values, shown to at most three decimals.
            Series.TrackerFormatString = "{0}" + System.Environment.NewLine + "{1}: {2:0.###}" + System.Environment.NewLine + "{3}: {4:0.###}";

            // Must run after Series is created because it compares against Series' current
            // properties; its changed flag is not needed here.
            UpdateCarSeriesAppeareance(aCarColour, lineStyle, lineWidth, markerSize, markerStyle, markerColor);

            // The projection title appends "Proj" straight onto the car ID, without the space used
            // by the other extra series titles.
            EstimatedRaceSeries = new HHOxyLineSeries();
            EstimatedRaceSeries.LineStyle = LineStyle.Dash;
            EstimatedRaceSeries.StrokeThickness = 2;
            EstimatedRaceSeries.Title = CarID + "Proj";
            EstimatedRaceSeries.Color = OxyPlotHelpers.GetOxyColor(CarColor);

            Laps = new List<GapGraphLapItem>();
            EstimatedLaps = new List<GapGraphLapItem>();



            FuelGhostSeries = new HHOxyLineSeries
            {
                Color = OxyPlotHelpers.GetOxyColor(CarColor),
                StrokeThickness = 2,
                LineStyle = LineStyle.Dot,
                Title = CarID + " Full Fuel"
            };

            TyreFuelGhostSeries = new HHOxyLineSeries
            {
                Color = OxyPlotHelpers.GetOxyColor(CarColor),
                StrokeThickness = 2,
                LineStyle = LineStyle.DashDashDot,
                Title = CarID + " Tyres & Fuel"
            };

            // Shares the DashDashDot style of TyreFuelGhostSeries, so the two differ only in
            // thickness, 1 against 2.
            ProjectedFuelSeries = new HHOxyLineSeries
            {
                Color = OxyPlotHelpers.GetOxyColor(CarColor),
                StrokeThickness = 1,
                LineStyle = LineStyle.DashDashDot,
                Title = CarID + " Fuel Proj"
            };
        }

        /// <summary>
        /// Returns the existing custom ghost series for the given name, or creates one with the specified style.
        /// </summary>
        public HHOxyLineSeries GetOrCreateCustomGhostSeries(string ghostName, int styleIndex)
        {
            // Lookup is by exact name, so a repeat call returns the first series and ignores its
            // styleIndex.
            if (!CustomGhostSeries.TryGetValue(ghostName, out var series))
            {
                // Unlike the series made in the constructor, custom ghosts are bound to the axis
                // with key "yAxis".
                series = new HHOxyLineSeries
                {
                    Color = OxyPlotHelpers.GetOxyColor(CarColor),
                    StrokeThickness = 2,
                    LineStyle = GhostLineStyles[System.Math.Abs(styleIndex) % GhostLineStyles.Length],
                    Title = CarID + " " + ghostName,
                    YAxisKey = "yAxis"
                };
                CustomGhostSeries[ghostName] = series;
            }
            return series;
        }

        /// <summary>
        /// Sets each main-series property only when it differs and returns true if at least one
        /// did, so a caller can skip a refresh when false. BaseMarkerSize is stored even when
        /// nothing changed.
        /// </summary>
        public bool UpdateCarSeriesAppeareance(Color carColor, eDashStyle lineStyle, int lineWidth, int markerSize, eMarkerStyle markerStyle, Color markerColor)
        {
            bool returnValue = false;

            OxyColor oxyColor = OxyPlotHelpers.GetOxyColor(carColor);
            BaseMarkerSize = markerSize;

            if (Series.Color != oxyColor)
            {
                returnValue = true;
                Series.Color = oxyColor;
            }

            LineStyle style = OxyPlotHelpers.GetOxyLineStyle(lineStyle);
            if (Series.LineStyle != style)
            {
                returnValue = true;
                Series.LineStyle = style;
            }
            if (Series.StrokeThickness != lineWidth)
            {
                returnValue = true;
                Series.StrokeThickness = lineWidth;
            }
            if (Series.MarkerSize != markerSize)
            {
                returnValue = true;
                Series.MarkerSize = markerSize;
            }

            MarkerType newMarkerType = OxyPlotHelpers.ConvertMarkerStyle(markerStyle);
            if (Series.MarkerType != newMarkerType)
            {
                returnValue = true;
                Series.MarkerType = newMarkerType;

                // For marker styles from Star5 onward in the enum, the outline takes the current
                // fill so the marker draws in one colour; if the fill also changes below, the
                // stroke is synced again.
                if (markerStyle >= eMarkerStyle.Star5)
                    Series.MarkerStroke = Series.MarkerFill;
            }

            OxyColor oxymarkerColor = OxyPlotHelpers.GetOxyColor(markerColor);
            // A fill change always carries over to the stroke, keeping outline and fill the same
            // colour.
            if (Series.MarkerFill != oxymarkerColor)
            {
                returnValue = true;
                Series.MarkerFill = oxymarkerColor;
                Series.MarkerStroke = Series.MarkerFill;
            }

            return returnValue;
        }

        /// <summary>
        /// Recolours every series, custom ghosts included, with the new car colour; only the main
        /// series is then signalled as updated.
        /// </summary>
        protected override void OnCarColourChanged()
        {
            base.OnCarColourChanged();

            OxyColor c = OxyPlotHelpers.GetOxyColor(CarColor);
            Series.Color = c;
            EstimatedRaceSeries.Color = c;
            FuelGhostSeries.Color = c;
            TyreFuelGhostSeries.Color = c;
            foreach (var s in CustomGhostSeries.Values)
                s.Color = c;
            ProjectedFuelSeries.Color = c;

            Series.OnSeriesUpdated();
        }

        /// <summary>
        /// Clears data only: series objects, their styles and the CustomGhostSeries entries stay,
        /// so the same series can be filled again.
        /// </summary>
        public void Dispose()
        {
            Laps.Clear();
            EstimatedLaps.Clear();

            Series.Points.Clear();
            EstimatedRaceSeries.Points.Clear();
            FuelGhostSeries.Points.Clear();
            TyreFuelGhostSeries.Points.Clear();
            foreach (var s in CustomGhostSeries.Values)
                s.Points.Clear();
            ProjectedFuelSeries.Points.Clear();
        }
    }
}
