/*
 * Translates the app's colour, dash and marker settings into their OxyPlot equivalents, and marker
 * types back again. Each method is a stateless mapping, so calls need no particular order. Values
 * with no counterpart fall back to a fixed default instead of throwing.
 */
using BeldeVel.Core.NETStandard.Enums;
using static BeldeVel.ReportGeneration.Globals;
using OxyPlot;
using System.Drawing;

namespace BrivoVik.WinFormsControls.Graphing
{
    public static class OxyPlotHelpers
    {
        /// <summary>
        /// Extension on System.Drawing.Color that copies all four channels, alpha included, so a
        /// semi-transparent colour stays semi-transparent in the plot.
        /// </summary>
        public static OxyColor GetOxyColor(this Color aColour)
        {
            return OxyColor.FromArgb(aColour.A, aColour.R, aColour.G, aColour.B);
        }

        /// <summary>
        /// Picks the matching OxyPlot line pattern for each named dash style.
        /// </summary>
        public static LineStyle GetOxyLineStyle(eDashStyle aLineStyle)
        {
            switch (aLineStyle)
            {
                case eDashStyle.Dash:
                    return LineStyle.Dash;
                case eDashStyle.DashDot:
                    return LineStyle.DashDot;
                case eDashStyle.DashDotDot:
                    return LineStyle.DashDotDot;
                case eDashStyle.Dot:
                    return LineStyle.Dot;
                case eDashStyle.Solid:
                    return LineStyle.Solid;
                // Any unlisted or out-of-range value draws a solid line.
                default:
                    return LineStyle.Solid;
            }
        }

        /// <summary>
        /// Maps each named marker style to the OxyPlot marker of the same shape.
        /// </summary>
        public static MarkerType ConvertMarkerStyle(eMarkerStyle style)
        {
            switch (style)
            {
                case eMarkerStyle.Circle:
                    return MarkerType.Circle;
                case eMarkerStyle.Cross:
                    return MarkerType.Cross;
                case eMarkerStyle.Diamond:
                    return MarkerType.Diamond;
                case eMarkerStyle.Plus:
                    return MarkerType.Plus;
                case eMarkerStyle.Square:
                    return MarkerType.Square;
                case eMarkerStyle.Star:
                    return MarkerType.Star;
                case eMarkerStyle.Triangle:
                    return MarkerType.Triangle;
                // Unmatched styles give MarkerType.None, so the series is drawn without markers.
                default:
                    return MarkerType.None;
            }
        }

        /// <summary>
        /// Inverse of ConvertMarkerStyle for the seven shared shapes, but not a full round trip.
        /// For example, MarkerType.None falls to the default here and returns Circle, and
        /// ConvertMarkerStyle then turns that into MarkerType.Circle rather than None.
        /// </summary>
        public static eMarkerStyle ConvertMarkerType(MarkerType markerType)
        {
            switch (markerType)
            {
                case MarkerType.Circle:
                    return eMarkerStyle.Circle;
                case MarkerType.Plus:
                    return eMarkerStyle.Plus;
                case MarkerType.Cross:
                    return eMarkerStyle.Cross;
                case MarkerType.Diamond:
                    return eMarkerStyle.Diamond;
                case MarkerType.Square:
                    return eMarkerStyle.Square;
                case MarkerType.Star:
                    return eMarkerStyle.Star;
                case MarkerType.Triangle:
                    return eMarkerStyle.Triangle;
                default:
                    return eMarkerStyle.Circle;
            }
        }
    }
}
