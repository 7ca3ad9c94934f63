/*
 * Holds a target percentage and its lap time delta, plus an id and an inclusion flag, and converts
 * them to and from XML child elements. SaveToXML writes four tags that LoadFromXML reads back by
 * name. Numbers use invariant culture both ways, so a saved file parses the same on any locale.
 */
using BeldeVel.Core.NETStandard.Helpers;
using System;
using System.ComponentModel;
using System.Globalization;
using System.Xml;

namespace BeldeVel.StrategySimulation
{
    public class EngineMapDeltaParameters : ISaveableToXML
    {
        /// <summary>
        /// A fresh Guid is made for each instance, and LoadFromXML replaces it when a Guid tag is
        /// present.
        /// </summary>
        [Browsable(false)]
        public Guid Guid { get; set; } = Guid.NewGuid();

        [DisplayName("Target [%]")]
        public double Target { get; set; }
        [DisplayName("Delta LapTime [s]")]
        public double LapTimeDelta { get; set; }
        [Browsable(false)]
        public bool UseInSimulation { get; set; } = true;

        public void LoadFromXML(XmlElement element)
        {
            // Each child node is cast to XmlElement, so a text or comment child throws. Tags not
            // matched below are ignored, and missing tags leave current values in place.
            foreach(XmlElement child in element.ChildNodes)
            {
                switch(child.Name)
                {
                    case "Guid":
                        this.Guid = Guid.Parse(child.InnerText);
                        break;
                    case "Target":
                        this.Target = double.Parse(child.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case "LapTimeDelta":
                        this.LapTimeDelta = double.Parse(child.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case "UseInSimulation":
                        this.UseInSimulation = bool.Parse(child.InnerText);
                        break;
                }
            }
        }

        public void SaveToXML(XmlElement element)
        {
            XMLHelperFunctions.WriteToXML("Guid", Guid.ToStringInvariant(), element);
            XMLHelperFunctions.WriteToXML("Target", this.Target.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("LapTimeDelta", this.LapTimeDelta.ToString(CultureInfo.InvariantCulture), element);
            // bool.ToString gives True or False, which bool.Parse reads back.
            XMLHelperFunctions.WriteToXML("UseInSimulation", this.UseInSimulation.ToString(), element);
        }
    }
}
