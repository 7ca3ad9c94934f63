/*
 * Holds one custom ghost option (a display name, an offset, a multiplier and four on/off flags)
 * and copies it to and from child elements of an XML element. SaveToXML passes each value with a
 * tag name to XMLHelperFunctions.WriteToXML. LoadFromXML matches child elements back by those same
 * tag names. A separate event-argument class carries a list of these ghosts to handlers.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;

namespace BrivoVik.Core.Definitions.DataContainers
{
    /// <summary>
    /// This class defines the ghost name and offset of a specific ghost option
    /// </summary>
    public class CustomGhost
    {
        [DisplayName("Name")]
        public string DisplayName { get; set; }
          
        [DisplayName("Offset")]
        public double Offset { get; set; }
          
        [DisplayName("Multiplier")]
        public double Multiplier { get; set; }

        [DisplayName("Fuel")]
        public bool IsRefuel { get; set; }

        [DisplayName("Incl Stop & Go Pit Loss")]
        public bool IncludePitLaneLoss { get; set; }

        [DisplayName("Incl GTP/GTD Refill Time")]
        public bool IncludeGTPGTDRefillTime { get; set; }

        /// <summary>
        /// Starts true, so a ghost loaded from XML that has no IsEnabled element stays enabled.
        /// </summary>
        [DisplayName("Enabled")]
        public bool IsEnabled { get; set; } = true;

        public void SaveToXML(XmlElement anElement)
        {
            XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "DisplayName", DisplayName, anElement);
            // Numbers are written as invariant-culture text because LoadFromXML parses them with
            // CultureInfo.InvariantCulture; text in another culture's format would not read back
            // to the same value.
            XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "Offset", PropertyHelper.ToStringInvariant(Offset), anElement);
            XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "Multiplier", PropertyHelper.ToStringInvariant(Multiplier), anElement);
            XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "IsRefuel", IsRefuel.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "IncludePitLaneLoss", IncludePitLaneLoss.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "IncludeGTPGTDRefillTime", IncludeGTPGTDRefillTime.ToString(), anElement);
            XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "IsEnabled", IsEnabled.ToString(), anElement);
        }

        public void LoadFromXML(XmlElement anElement)
        {
            // The foreach casts every child node to XmlElement, so the element should hold only
            // element children. Tags not named below are skipped, and any property with no tag
            // keeps the value it already had.
            foreach (XmlElement element in anElement.ChildNodes)
            {
                switch (element.Name)
                {
                    case "DisplayName": DisplayName = element.InnerText; break;
                    case "Offset": Offset = double.Parse(element.InnerText, CultureInfo.InvariantCulture); break;
                    case "Multiplier": Multiplier = double.Parse(element.InnerText, CultureInfo.InvariantCulture); break;
                    // bool.Parse accepts "True" or "False" in any letter case and throws
                    // FormatException on other text, leaving properties set earlier in the loop
                    // already changed.
                    case "IsRefuel": IsRefuel = bool.Parse(element.InnerText); break;
                    case "IncludePitLaneLoss": IncludePitLaneLoss = bool.Parse(element.InnerText); break;
                    // Either tag name sets the same flag; SaveToXML writes only
                    // IncludeGTPGTDRefillTime.
                    case "IncludeGTPGTDRefillTime":
                    case "IncludeGTPRefillTime": IncludeGTPGTDRefillTime = bool.Parse(element.InnerText); break;
                    case "IsEnabled": IsEnabled = bool.Parse(element.InnerText); break;
                }
            }
        }
    }

    /// <summary>
    /// Custom ghost changed event arguments
    /// </summary>
    public class CustomGhostChangedEventArgs : System.EventArgs
    {
        public List<CustomGhost> Ghosts { get; set; }

        public CustomGhostChangedEventArgs(List<CustomGhost> ghosts)
        {
            // Stores the caller's list reference itself, so later changes to that list show
            // through Ghosts.
            this.Ghosts = ghosts;
        }
    }
}
