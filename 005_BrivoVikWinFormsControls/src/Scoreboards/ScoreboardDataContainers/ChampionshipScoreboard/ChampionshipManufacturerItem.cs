/*
 * Maps a default manufacturer name to the name shown in its place, and saves and loads both
 * strings as child elements of an XML element.
 */
using System.ComponentModel;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers.ChampionshipScoreboard
{
    /// <summary>
    /// Used for mapping default manufacturer names to those the user wants
    /// to use for display 
    /// </summary>
    public class ChampionshipManufacturerItem : ISaveableToXML
    {
        [DisplayName("Default Manufacturer")]
        public string DefaultManufacturer { get; set; }
        [DisplayName("Manufacturer")]
        public string Manufacturer { get; set;}

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="defaultManufacturer">Name to match on</param>
        /// <param name="manufacturer">Name to be displayed</param>
        public ChampionshipManufacturerItem(string defaultManufacturer, string manufacturer)
        {
            DefaultManufacturer = defaultManufacturer;
            Manufacturer = manufacturer;
        }

        /// <summary>
        /// The parameterless constructor leaves both names null, so an instance can be created
        /// empty and then filled by LoadFromXML.
        /// </summary>
        public ChampionshipManufacturerItem()
        {
            
        }

        #region ISaveable members
        public void LoadFromXML(XmlElement element)
        {
            // Child elements are matched by name in any order. Unknown elements are ignored, and a
            // missing element leaves the current value unchanged.
            foreach (XmlNode node in element.ChildNodes)
            {

                switch (node.Name)
                {
                    case "DefaultManufacturer":
                        DefaultManufacturer = node.InnerText;
                        break;
                    case "Manufacturer":
                        Manufacturer = node.InnerText;
                        break;
                }

            }
        }

        /// <summary>
        /// Writes the values under the same element names that LoadFromXML matches, which keeps the
        /// pair round-tripping; renaming one side alone breaks loading.
        /// </summary>
        public void SaveToXML(XmlElement element)
        {
            XMLHelperFunctions.WriteToXML("DefaultManufacturer", DefaultManufacturer, element);
            XMLHelperFunctions.WriteToXML("Manufacturer", Manufacturer, element);
        }
        #endregion

    }
}
