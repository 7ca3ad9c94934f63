/*
 * A gap zone made of a name, a reference line and a time offset from that line, stored as XML
 * child elements.
 */
using BeldeVel.Core.NETStandard.Helpers;
using System.ComponentModel;
using System.Xml;

namespace BrivoVik.WinFormsControls.TrackMaps.GapTrackMap
{
    public class GapTrackMapZone : ISaveableToXML
    {
        [DisplayName("Name")]
        public string ZoneName { get; set; }

        [DisplayName("Ref Line")]
        public string ReferenceLine { get; set; }

        [DisplayName("Delta Time")]
        public double TimeFromReferenceLine { get; set; }

        /// <summary>
        /// Matches child elements by name and ignores unknown names, and every child node must be
        /// an XmlElement for the foreach cast. TimeFromReferenceLine is parsed with the invariant
        /// culture, matching the invariant string that SaveToXML writes, so files read back the
        /// same value whatever the locale.
        /// </summary>
        public void LoadFromXML(XmlElement anElement)
        {
            var valueElements = anElement.ChildNodes;
            foreach (XmlElement valueElement in valueElements)
            {
                switch (valueElement.Name)
                {
                    case "ZoneName":
                        ZoneName = valueElement.InnerText;
                        break;
                    case "ReferenceLine":
                        ReferenceLine = valueElement.InnerText;
                        break;
                    case "TimeFromReferenceLine":
                        TimeFromReferenceLine = double.Parse(valueElement.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                }
            }
        }

        public void SaveToXML(XmlElement anElement)
        {
            XMLHelperFunctions.WriteToXML("ZoneName", ZoneName, anElement);
            XMLHelperFunctions.WriteToXML("ReferenceLine", ReferenceLine, anElement);
            XMLHelperFunctions.WriteToXML("TimeFromReferenceLine", TimeFromReferenceLine.ToStringInvariant(), anElement);
        }
    }
}
