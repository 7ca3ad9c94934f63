/*
 * Stores one named points entry for the manufacturers championship and persists it to and from XML
 * child elements named Item and Points.
 */
using System;
using System.ComponentModel;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers.ChampionshipScoreboard
{
    public class ManufacturersChampionshipPointsItem : ISaveableToXML
    {
        [DisplayName("Item")]
        public string Item { get; set; }

        [DisplayName("Points")]
        public double Points { get; set; }

        /// <summary>
        /// Points defaults to 0 when only the item name is given.
        /// </summary>
        public ManufacturersChampionshipPointsItem(string item, double points = 0)
        {
            this.Item = item;
            Points = points;
        }

        public ManufacturersChampionshipPointsItem()
        {
            
        }

        #region ISaveable members
        public void LoadFromXML(XmlElement element)
        {
            foreach (XmlNode node in element.ChildNodes)
            {
                
                switch (node.Name)
                {
                    case "Item":
                        Item = node.InnerText;
                        break;
                    case "Points":
                        // Parsed with the invariant culture, so "12.5" reads as twelve and a half
                        // on any machine. Text that is not a number throws FormatException, and a
                        // missing Points element leaves the previous value.
                        Points = Double.Parse(node.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                }

            }
        }

        public void SaveToXML(XmlElement element)
        {
            XMLHelperFunctions.WriteToXML("Item", Item, element);
            // Points is written through ToStringInvariant so that the saved text feeds back into
            // the invariant parse in LoadFromXML.
            XMLHelperFunctions.WriteToXML("Points", Points.ToStringInvariant(), element);

        }
        #endregion
        
    }
}
