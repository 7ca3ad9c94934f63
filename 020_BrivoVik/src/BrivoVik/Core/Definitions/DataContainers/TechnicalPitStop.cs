/*
 * Holds one technical pit stop as a length, a start time, an end time and an enabled flag, and
 * copies these to and from child elements of an XML element. SaveToXML writes numbers as
 * invariant-culture text, and LoadFromXML reads them back with CultureInfo.InvariantCulture,
 * matching child elements by tag name.
 */
using System.ComponentModel;
using System.Globalization;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;

namespace BrivoVik.Core.Definitions.DataContainers
{
    /// <summary>
    /// This class defines a technical pit stop in form of the start time, the end time 
    /// </summary>
    public class TechnicalPitStop
    {
        [DisplayName("Length (seconds)")]
        public double Length { get; set; }

        [DisplayName("Start Time (Hrs)")]
        public double StartTime { get; set; }

        [DisplayName("End Time (Hrs)")]
        public double EndTime { get; set; }

        /// <summary>
        /// Starts true, so XML with no IsEnabled element leaves the stop enabled.
        /// </summary>
        [DisplayName("Enabled")]
        public bool IsEnabled { get; set; } = true;

        public void SaveToXML(XmlElement anElement)
        {
            XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "Length", PropertyHelper.ToStringInvariant(Length), anElement);
            XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "StartTime", PropertyHelper.ToStringInvariant(StartTime), anElement);
            XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "EndTime", PropertyHelper.ToStringInvariant(EndTime), anElement);
            XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "IsEnabled", IsEnabled.ToString(), anElement);
        }

        public void LoadFromXML(XmlElement anElement)
        {
            // The foreach casts every child node to XmlElement. Unknown tags are ignored, absent
            // tags keep their current values, and number or bool text that cannot be parsed throws
            // from the Parse call.
            foreach (XmlElement element in anElement.ChildNodes)
            {
                switch (element.Name)
                {
                    case "Length": Length = double.Parse(element.InnerText, CultureInfo.InvariantCulture); break;
                    case "StartTime": StartTime = double.Parse(element.InnerText, CultureInfo.InvariantCulture); break;
                    case "EndTime": EndTime = double.Parse(element.InnerText, CultureInfo.InvariantCulture); break;
                    case "IsEnabled": IsEnabled = bool.Parse(element.InnerText); break;
                }
            }
        }
    }
}
