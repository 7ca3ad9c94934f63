/*
 * Represents one block of projected track status in the strategy planner, storing a start time and
 * an end time instead of a duration. A double-click on the block is passed on to subscribers of
 * TrackStatusDoubleClicked. SaveToXML writes the two times as invariant-culture text, and
 * LoadFromXML reads them back in the same format.
 */
using System;
using BrivoVik.Core.Definitions.Enums;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;
using System.Windows.Forms;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;

namespace BrivoVik.StrategySimulation.Planner
{
    /// <summary>
    /// Contains all the information about each block of a track status covering a some laps
    /// </summary>
    public class BaseStrategyPlannerProjectedTrackStatus : SessionOverviewTrackStatusRecord<IStrategyPlannerOptions>, ISaveableToXML
    {
        /// <summary>
        /// The end time is the start time plus the duration, so a start of 120 and a duration of 30
        /// gives an end of 150.
        /// </summary>
        public BaseStrategyPlannerProjectedTrackStatus(Guid anID, eTrackStatus trackStatus, double aStartTime, double aDuration, IStrategyPlannerOptions anOptions)
            : base(anID, trackStatus, aStartTime, aStartTime + aDuration, 0, 0, anOptions) { }

        public event EventHandler<MouseEventArgs> TrackStatusDoubleClicked;

        public override void HandleDoubleClick(MouseEventArgs e)
        {
            // If no handler is subscribed, the double-click is ignored.
            TrackStatusDoubleClicked?.Invoke(this, e);
        }

        public virtual void SaveToXML(XmlElement anElement)
        {
            // The invariant culture keeps '.' as the decimal separator on every locale, which
            // matches the parse in LoadFromXML.
            XMLHelperFunctions.WriteToXML("StartTime", StartTime.ToString(System.Globalization.CultureInfo.InvariantCulture), anElement);
            XMLHelperFunctions.WriteToXML("EndTime", EndTime.ToString(System.Globalization.CultureInfo.InvariantCulture), anElement);
        }

        public virtual void LoadFromXML(XmlElement anElement)
        {
            // Child elements with other names are skipped, and a time that is absent from the XML
            // keeps its current value.
            foreach (XmlElement elem in anElement.ChildNodes)
            {
                switch (elem.Name)
                {
                    // double.Parse throws a FormatException if the stored text is not a number.
                    case "StartTime": StartTime = double.Parse(elem.InnerText, System.Globalization.CultureInfo.InvariantCulture); break;
                    case "EndTime": EndTime = double.Parse(elem.InnerText, System.Globalization.CultureInfo.InvariantCulture); break;
                }
            }
        }
    }
}
