/*
 * Holds one car's graph data: its laps keyed by lap number and one line series per tag type ID. It
 * keeps those series in step with the car colour and the shared line settings, and empties
 * everything on dispose.
 */
using OxyPlot;
using System;
using System.Collections.Generic;
using BeldeVel.Core.NETStandard.Graphing;

namespace BrivoVik.WinFormsControls.Graphing.LapNumericTagGraph
{
    public class LapNumericTagGraphCar : BaseCarGraphCar
    {
        public SortedList<int, LapNumericTagGraphLap> Laps { get; set; } = [];
        public Dictionary<Guid, HHOxyLineSeries> LapNumericTagSeries { get; } = [];
        public LapNumericTagGraphCar(string aCarID, System.Drawing.Color aCarColour, string aCategoryID, string aTyreManufacturerID)
            : base(aCarID, aCarColour, aCategoryID, aTyreManufacturerID)
        {

        }

        /// <summary>
        /// Returns true when at least one series had its thickness or style changed, and false when
        /// none needed a change or the car has no series yet.
        /// </summary>
        public override bool UpdateSeriesAppearance(double lineThickness, LineStyle lineStyle)
        {
            bool update = false;

            foreach (HHOxyLineSeries ls in LapNumericTagSeries.Values)
            {
                if (ls.StrokeThickness != lineThickness)
                {
                    ls.StrokeThickness = lineThickness;
                    update = true;
                }
                if (ls.LineStyle != lineStyle)
                {
                    ls.LineStyle = lineStyle;
                    update = true;
                }
            }

            return update;
        }

        /// <summary>
        /// Every existing series is recoloured after the base update, so a colour change reaches
        /// lines that were created earlier.
        /// </summary>
        protected override void OnCarColourChanged()
        {
            base.OnCarColourChanged();

            foreach (var ls in LapNumericTagSeries.Values)
            {
                ls.Color = OxyPlotHelpers.GetOxyColor(CarColor);
            }
        }  
      
        /// <summary>
        /// Laps, series points and the series map are cleared before base disposal, so this object
        /// keeps no lap data afterwards.
        /// </summary>
        public override void Dispose()
        {
            Laps.Clear();

            foreach (HHOxyLineSeries ls in LapNumericTagSeries.Values)
            {
                ls.Points.Clear();
            }
            LapNumericTagSeries.Clear();

            base.Dispose();
        }
    }
}
