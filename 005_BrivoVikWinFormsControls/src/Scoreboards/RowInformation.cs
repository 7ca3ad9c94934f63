/*
 * Stores one row's ID, height and highlight flag and saves them to a RowInformation XML element,
 * or loads them back from one. Loading walks the element's children by name, so unknown elements
 * are ignored and missing ones leave the current values.
 */
using System;
using System.Xml;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    public class RowInformation
    {
        #region PROPERTIES

        public string RowID { get; set; }
        public int RowHeight { get; set; }
        public bool IsRowHighlighted { get; set; }

        #endregion PROPERTIES

        #region CONSTRUCTORS

        public RowInformation() { }

        public RowInformation(string aRowID, int aRowHeight, bool aIsRowHighlighted)
        {
            RowID = aRowID;
            RowHeight = aRowHeight;
            IsRowHighlighted = aIsRowHighlighted;
        }

        #endregion CONSTRUCTORS


        #region I/O
        /// <summary>
        /// Adds a RowInformation child under the given parent. The flag is written with
        /// bool.ToString, which gives text that bool.Parse in LoadFromXML accepts.
        /// </summary>
        public void SaveToXML(System.Xml.XmlElement parentXMLElement)
        {
            XmlDocument myXMLDoc = parentXMLElement.OwnerDocument;

            XmlElement myRowInformationElement = null;
            XmlElement myPropertyElement = null;

            myRowInformationElement = myXMLDoc.CreateElement("RowInformation");

            // Add row ID
            myPropertyElement = myXMLDoc.CreateElement("RowID");
            myPropertyElement.InnerText = RowID;
            myRowInformationElement.AppendChild(myPropertyElement);

            // Add row height
            myPropertyElement = myXMLDoc.CreateElement("RowHeight");
            myPropertyElement.InnerText = RowHeight.ToString();
            myRowInformationElement.AppendChild(myPropertyElement);

            // Add Is highlighted
            myPropertyElement = myXMLDoc.CreateElement("IsRowHighlighted");
            myPropertyElement.InnerText = IsRowHighlighted.ToString();
            myRowInformationElement.AppendChild(myPropertyElement);

            parentXMLElement.AppendChild(myRowInformationElement);
        }

        /// <summary>
        /// Must be given the RowInformation element itself, not the parent passed to SaveToXML.
        /// Text that is not a valid number or boolean makes Int32.Parse or bool.Parse throw.
        /// </summary>
        public void LoadFromXML(System.Xml.XmlElement parentXMLElement)
        {
            for (int i = 0; i <= parentXMLElement.ChildNodes.Count - 1; i++)
            {
                switch (parentXMLElement.ChildNodes[i].Name)
                {
                    case "RowID":
                        //Row number
                        RowID = parentXMLElement.ChildNodes[i].InnerText;
                        break;
                    case "RowHeight":
                        //Row Height
                        RowHeight = Int32.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "IsRowHighlighted":
                        IsRowHighlighted = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    default:
                        break;
                }
            }
        }
        #endregion I/O
    }
}
