/*
 * Holds a speed-graph data selection and persists part of it as child elements of an XML element.
 * SaveToXML writes Type, CarId and ShowInFrontAndBehind as text, and LoadFromXML reads those same
 * three names back. Neither method writes or reads the session or lap properties.
 */
using BrivoVik.DAL;
using System;

namespace BrivoVik.WinFormsControls.GpsData
{
    public class GpsSpeedGraphDataSelection : BeldeVel.Core.NETStandard.Helpers.ISaveableToXML
    {
        public eGraphDataSelectionType Type { get; set; }
        public string CarId { get; set; } = "";
        public bool ShowInFrontAndBehind { get; set; }

        public string SessionName { get; set; }
        public string SessionId { get; set; }

        public string LapId { get; set; }
        public int LapNumber { get; set; }

        #region Load/Saving
        public void LoadFromXML(System.Xml.XmlElement anElement)
        {
            // Child elements with other names are skipped, and a missing element leaves its
            // property unchanged.
            foreach (System.Xml.XmlElement loopElement in anElement.ChildNodes)
            {
                switch (loopElement.Name)
                {
                    case "Type":
                        {
                            // Type is saved as its integer value, so renumbering enum members
                            // changes what saved files load as; non-numeric text makes int.Parse
                            // throw.
                            Type = (eGraphDataSelectionType)int.Parse(loopElement.InnerText);
                            break;
                        }
                    case "CarId":
                        {
                            CarId = loopElement.InnerText;
                            break;
                        }
                    case "ShowInFrontAndBehind":
                        {
                            // bool.Parse accepts the "True"/"False" text that bool.ToString
                            // writes.
                            ShowInFrontAndBehind = bool.Parse(loopElement.InnerText);
                            break;
                        }
                }
            }
        }

        public void SaveToXML(System.Xml.XmlElement anElement)
        {
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("Type", ((int)Type).ToString(), anElement);
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("CarId", CarId, anElement);
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("ShowInFrontAndBehind", ShowInFrontAndBehind.ToString(), anElement);
        }
        #endregion
    }
}
