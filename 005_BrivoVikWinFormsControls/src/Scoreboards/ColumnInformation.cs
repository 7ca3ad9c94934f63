/*
 * Holds the layout and delta settings of one scoreboard column and saves them as a
 * ColumnInformation XML element, or loads them from one. Each property is stored as its own child
 * element, and loading applies only the elements it recognises, so a missing element leaves that
 * property as it was.
 */
using System;
using System.Xml;
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    public class ColumnInformation
    {

        /// <summary>
        /// The desired index is kept next to the actual one, so both can differ after construction,
        /// and both are saved and loaded.
        /// </summary>
        private int myDesiredColumnDisplayIndex;
        private int myActualColumnDisplayIndex;
        #region PROPERTIES
        public string ColumnName { get; set; }
        public string ColumnDisplayName { get; set; }
        public int ActualColumnDisplayIndex
        {
            get
            {
                return myActualColumnDisplayIndex;
            }
            set
            {
                myActualColumnDisplayIndex = value;
            }
        }
        public int DesiredColumnDisplayIndex
        {
            get
            {
                return myDesiredColumnDisplayIndex;
            }
            set
            {
                myDesiredColumnDisplayIndex = value;
            }
        }
        public bool IsColumnVisible { get; set; }
        public int ColumnWidth { get; set; }
        public bool IsListColumn { get; set; }
        public string ListName { get; set; }
        public eSectorTypes SectorType { get; set; }
        public int SectorNumber { get; set; }
        public bool IsDeltaAble { get; set; }
        public bool IsCategorySpecific { get; set; }
        public TimeDataType.eDeltaValueDisplayMode DeltaMode { get; set; }
        public string DeltaReference { get; set; }

        /// <summary>
        /// Built through the thirteen-argument constructor. IsCategorySpecific is not passed, so
        /// the copy keeps its default value.
        /// </summary>
        public ColumnInformation Clone()
        {
            return new ColumnInformation(this.ColumnName, this.ColumnDisplayName, this.ActualColumnDisplayIndex,
                this.DesiredColumnDisplayIndex, this.IsColumnVisible, this.ColumnWidth, this.IsListColumn, this.ListName,
                this.SectorType, this.SectorNumber, this.IsDeltaAble, this.DeltaMode, this.DeltaReference);
        }
        #endregion PROPERTIES

        #region CONSTRUCTORS
        public ColumnInformation() { }

        /// <summary>
        /// For non-list columns. A width of zero or less becomes 25, and both display indexes start
        /// at anIndex. SectorType and SectorNumber keep their default values.
        /// </summary>
        public ColumnInformation(string aColumnName, string aColumnDisplayName, int anIndex, int aColumnWidth, bool aIsDeltaAble, TimeDataType.eDeltaValueDisplayMode aDeltaMode, string aDeltaReference)
        {
            ColumnName = aColumnName;
            ColumnDisplayName = aColumnDisplayName;
            this.ActualColumnDisplayIndex = anIndex;
            this.DesiredColumnDisplayIndex = anIndex;
            this.IsColumnVisible = true;
            if (aColumnWidth <= 0)
            {
                this.ColumnWidth = 25;
            }
            else
            {
                this.ColumnWidth = aColumnWidth;
            }
            this.IsListColumn = false;
            this.IsDeltaAble = aIsDeltaAble;
            this.DeltaMode = aDeltaMode;
            this.DeltaReference = aDeltaReference;
        }

        /// <summary>
        /// Same as the constructor above but also sets list and sector fields. A width of zero or
        /// less is stored as given here, not replaced by 25.
        /// </summary>
        public ColumnInformation(string aColumnName, string aColumnDisplayName, int anIndex, int aColumnWidth, bool aIsListColumn, string aListName, eSectorTypes aSectorType, int aSectorNumber, bool aIsDeltaAble, TimeDataType.eDeltaValueDisplayMode aDeltaMode, string aDeltaReference)
        {
            ColumnName = aColumnName;
            ColumnDisplayName = aColumnDisplayName;
            this.ActualColumnDisplayIndex = anIndex;
            this.DesiredColumnDisplayIndex = anIndex;
            this.IsColumnVisible = true;
            this.ColumnWidth = aColumnWidth;
            this.IsListColumn = aIsListColumn;
            this.ListName = aListName;
            this.SectorType = aSectorType;
            this.SectorNumber = aSectorNumber;
            this.IsDeltaAble = aIsDeltaAble;
            this.DeltaMode = aDeltaMode;
            this.DeltaReference = aDeltaReference;
        }

        /// <summary>
        /// Takes the actual and desired indexes and the visibility separately. Sector fields are
        /// left at their default values.
        /// </summary>
        public ColumnInformation(string aColumnName, string aColumnDisplayName, int anActualDisplayIndex,
            int aDesiredDisplayIndex, bool anIsColumnVisible, int aColumnWidth, bool aIsListColumn, string aListName, bool aIsDeltaAble, TimeDataType.eDeltaValueDisplayMode aDeltaMode, string aDeltaReference)
        {
            this.ColumnName = aColumnName;
            this.ColumnDisplayName = aColumnDisplayName;
            this.ActualColumnDisplayIndex = anActualDisplayIndex;
            this.DesiredColumnDisplayIndex = aDesiredDisplayIndex;
            this.IsColumnVisible = anIsColumnVisible;
            this.ColumnWidth = aColumnWidth;
            this.IsListColumn = aIsListColumn;
            this.ListName = aListName;
            this.IsDeltaAble = aIsDeltaAble;
            this.DeltaMode = aDeltaMode;
            this.DeltaReference = aDeltaReference;
        }

        /// <summary>
        /// The full form, which Clone uses to copy every field it passes.
        /// </summary>
        public ColumnInformation(string aColumnName, string aColumnDisplayName, int anActualDisplayIndex,
            int aDesiredDisplayIndex, bool anIsColumnVisible, int aColumnWidth, bool aIsListColumn, string aListName,
            eSectorTypes aSectorType, int aSectorNumber, bool aIsDeltaAble, TimeDataType.eDeltaValueDisplayMode aDeltaMode, string aDeltaReference)
        {
            this.ColumnName = aColumnName;
            this.ColumnDisplayName = aColumnDisplayName;
            this.ActualColumnDisplayIndex = anActualDisplayIndex;
            this.DesiredColumnDisplayIndex = aDesiredDisplayIndex;
            this.IsColumnVisible = anIsColumnVisible;
            this.ColumnWidth = aColumnWidth;
            this.IsListColumn = aIsListColumn;
            this.ListName = aListName;
            this.SectorType = aSectorType;
            this.SectorNumber = aSectorNumber;
            this.IsDeltaAble = aIsDeltaAble;
            this.DeltaMode = aDeltaMode;
            this.DeltaReference = aDeltaReference;
        }
         

        #endregion CONSTRUCTORS

        /// <summary>
        /// Appends a new ColumnInformation element under parentXMLElement and does not change the
        /// parent's existing children. Booleans and enums are written with ToString, which gives
        /// the text that Boolean.Parse and Enum.Parse read back in LoadFromXML.
        /// </summary>
        public void SaveToXML(XmlElement parentXMLElement)
        {
            XmlDocument myXMLDoc = parentXMLElement.OwnerDocument;
            XmlElement myColumnInformationElement = null;
            XmlElement myPropertyElement = null;

            myColumnInformationElement = myXMLDoc.CreateElement("ColumnInformation");
            //Add column name
            myPropertyElement = myXMLDoc.CreateElement("ColumnName");
            myPropertyElement.InnerText = this.ColumnName;
            myColumnInformationElement.AppendChild(myPropertyElement);
            //Add column header
            myPropertyElement = myXMLDoc.CreateElement("ColumnDisplayName");
            myPropertyElement.InnerText = this.ColumnDisplayName;
            myColumnInformationElement.AppendChild(myPropertyElement);
            //Add ActualColumnDisplayIndex
            myPropertyElement = myXMLDoc.CreateElement("ActualColumnDisplayIndex");
            myPropertyElement.InnerText = this.ActualColumnDisplayIndex.ToString();
            myColumnInformationElement.AppendChild(myPropertyElement);
            //Add DesiredColumnDisplayIndex
            myPropertyElement = myXMLDoc.CreateElement("DesiredColumnDisplayIndex");
            myPropertyElement.InnerText = this.DesiredColumnDisplayIndex.ToString();
            myColumnInformationElement.AppendChild(myPropertyElement);
            //Add IsColumnVisible
            myPropertyElement = myXMLDoc.CreateElement("IsColumnVisible");
            myPropertyElement.InnerText = this.IsColumnVisible.ToString();
            myColumnInformationElement.AppendChild(myPropertyElement);
            //Add ColumnWidth
            myPropertyElement = myXMLDoc.CreateElement("ColumnWidth");
            myPropertyElement.InnerText = this.ColumnWidth.ToString();
            myColumnInformationElement.AppendChild(myPropertyElement);
            //Add IsListColumn
            myPropertyElement = myXMLDoc.CreateElement("IsListColumn");
            myPropertyElement.InnerText = this.IsListColumn.ToString();
            myColumnInformationElement.AppendChild(myPropertyElement);
            //Add ListName
            myPropertyElement = myXMLDoc.CreateElement("ListName");
            myPropertyElement.InnerText = this.ListName;
            myColumnInformationElement.AppendChild(myPropertyElement);
            //Add SectorType
            myPropertyElement = myXMLDoc.CreateElement("SectorType");
            myPropertyElement.InnerText = this.SectorType.ToString();
            myColumnInformationElement.AppendChild(myPropertyElement);
            //Add SectorNumber
            myPropertyElement = myXMLDoc.CreateElement("SectorNumber");
            myPropertyElement.InnerText = this.SectorNumber.ToString();
            myColumnInformationElement.AppendChild(myPropertyElement);
            // Add Delta info
            myPropertyElement = myXMLDoc.CreateElement("IsDeltaAble");
            myPropertyElement.InnerText = this.IsDeltaAble.ToString();
            myColumnInformationElement.AppendChild(myPropertyElement);
            myPropertyElement = myXMLDoc.CreateElement("DeltaMode");
            myPropertyElement.InnerText = this.DeltaMode.ToString();
            myColumnInformationElement.AppendChild(myPropertyElement);
            myPropertyElement = myXMLDoc.CreateElement("DeltaReference");
            myPropertyElement.InnerText = this.DeltaReference;
            myColumnInformationElement.AppendChild(myPropertyElement);

            parentXMLElement.AppendChild(myColumnInformationElement);
        }

        /// <summary>
        /// Expects the ColumnInformation element itself, not the parent handed to SaveToXML,
        /// because it matches child names such as ColumnName directly. A malformed number, boolean
        /// or enum name makes the matching Parse call throw, and the properties set before it stay
        /// changed.
        /// </summary>
        public void LoadFromXML(XmlElement parentXMLElement)
        {
            for (int i = 0; i <= parentXMLElement.ChildNodes.Count - 1; i++)
            {
                switch (parentXMLElement.ChildNodes[i].Name)
                {
                    case "ColumnName":
                        //Add column name
                        this.ColumnName = parentXMLElement.ChildNodes[i].InnerText;
                        break;
                    case "ColumnDisplayName":
                        //Add column header
                        this.ColumnDisplayName = parentXMLElement.ChildNodes[i].InnerText;
                        break;
                    case "ActualColumnDisplayIndex":
                        //Add ActualColumnDisplayIndex
                        this.ActualColumnDisplayIndex = Int32.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "DesiredColumnDisplayIndex":
                        //Add DesiredColumnDisplayIndex
                        this.DesiredColumnDisplayIndex = Int32.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "IsColumnVisible":
                        //Add IsColumnVisible
                        this.IsColumnVisible = Boolean.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "ColumnWidth":
                        //Add ColumnWidth
                        this.ColumnWidth = Int32.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "IsListColumn":
                        //Add IsListColumn
                        this.IsListColumn = Boolean.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "ListName":
                        //Add ListName
                        this.ListName = parentXMLElement.ChildNodes[i].InnerText;
                        break;
                    case "SectorType":
                        SectorType = (eSectorTypes)Enum.Parse(typeof(eSectorTypes), parentXMLElement.
                            ChildNodes[i].InnerText);
                        break;
                    case "SectorNumber":
                        SectorNumber = Int32.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    case "IsDeltaAble":
                        IsDeltaAble = Boolean.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                    // Also sets DeltaMode. Children are applied in document order, so a DeltaMode
                    // element after this one overrides what this case sets.
                    case "IsInDelta":
                        if (Boolean.Parse(parentXMLElement.ChildNodes[i].InnerText))
                        {
                            this.DeltaMode = TimeDataType.eDeltaValueDisplayMode.None;
                        }
                        else
                        {
                            this.DeltaMode = TimeDataType.eDeltaValueDisplayMode.Absolute;
                        }
                        break;
                    case "DeltaMode":
                        this.DeltaMode = (TimeDataType.eDeltaValueDisplayMode)Enum.Parse(typeof(TimeDataType.eDeltaValueDisplayMode), parentXMLElement.
                            ChildNodes[i].InnerText);
                        break;
                    case "DeltaReference":
                        this.DeltaReference = parentXMLElement.ChildNodes[i].InnerText;
                        break;
                    // Elements with any other name are skipped without error.
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Joins fields with semicolons, with the desired index before the actual one. For example,
        /// column Time with desired index 2, actual index 3, sector number 1 and visible set gives
        /// "Time;2;3;" followed by the sector type name, then ";1;True".
        /// </summary>
        public override string ToString()
        {
            return ColumnName + ";" + DesiredColumnDisplayIndex.ToString() + ";" + ActualColumnDisplayIndex.ToString() + ";" +
                   SectorType.ToString() + ";" + SectorNumber.ToString() + ";" + IsColumnVisible.ToString();
        }

    }
}
