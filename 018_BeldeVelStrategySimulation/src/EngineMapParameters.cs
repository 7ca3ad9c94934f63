/*
 * Describes an engine map by its name, fuel use per green lap and lap time effect, and saves it as
 * XML child elements. The XML tag names differ from the property names: Guid holds Id,
 * EngineMapName holds Name and EngineMapLapTimeEffect holds LapTimeDelta. SaveToXML and
 * LoadFromXML must use the same tags for values to round-trip. Numbers are written and parsed in
 * invariant culture.
 */
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.StrategySimulation.Parameters;
using System;
using System.Globalization;
using System.Xml;

namespace BeldeVel.StrategySimulation
{
    public class EngineMapParameters : ISaveableToXML, IEngineMapParameters
    {
        [System.ComponentModel.Browsable(false)]
        public Guid Id { get; set; } = Guid.NewGuid();
        [System.ComponentModel.DisplayName("Map name")]
        public string Name { get; set; } = "-";
        [System.ComponentModel.DisplayName("Fuel consumption [l/lap]")]
        public double GreenFuelConsumption { get; set; } = 2.00;

        /// <summary>
        /// Assigns Id a second new Guid, replacing the one from the initializer. Either one is
        /// overwritten when XML with a Guid tag is loaded.
        /// </summary>
        public EngineMapParameters()
        {
            Id = Guid.NewGuid();
        }
        [System.ComponentModel.DisplayName("Lap time effect [s]")]
        public double LapTimeDelta { get; set; }
        /// <summary>
        /// Returns Name, so any display that relies on ToString shows the map name.
        /// </summary>
        public override string ToString()
        {
            return this.Name;
        }

        public void LoadFromXML(XmlElement element)
        {
            // Every child node must be an element for the cast to work. Unknown tags are skipped
            // and absent ones keep their current values, for example GreenFuelConsumption stays
            // 2.00 if its tag is missing.
            foreach (XmlElement child in element.ChildNodes)
            {
                switch (child.Name)
                {
                    case "Guid":
                        this.Id = Guid.Parse(child.InnerText);
                        break;
                    case "EngineMapName":
                        this.Name = child.InnerText;
                        break;
                    case "GreenFuelConsumption":
                        this.GreenFuelConsumption = double.Parse(child.InnerText, CultureInfo.InvariantCulture);
                        break;
                    case "EngineMapLapTimeEffect":
                        this.LapTimeDelta = double.Parse(child.InnerText, CultureInfo.InvariantCulture);
                        break;

                }
            }
        }

        public void SaveToXML(XmlElement element)
        {
            XMLHelperFunctions.WriteToXML("Guid", Id.ToStringInvariant(), element);
            XMLHelperFunctions.WriteToXML("EngineMapName", Name, element);
            XMLHelperFunctions.WriteToXML("GreenFuelConsumption", this.GreenFuelConsumption.ToString(CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("EngineMapLapTimeEffect", this.LapTimeDelta.ToString(CultureInfo.InvariantCulture), element);
        }
    }
}
