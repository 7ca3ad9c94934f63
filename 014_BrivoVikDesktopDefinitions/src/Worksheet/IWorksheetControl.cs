/*
 * Contract for a desktop worksheet. It exposes its WinForms control, icon and ribbon content,
 * saves and loads itself under a given XML element, and raises events for close requests, renames
 * and new worksheets.
 */
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.DAL.Entities;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

namespace BrivoVik.Desktop.Definitions.Worksheet
{
    public interface IWorksheetControl
    {
        event RequestCloseWorksheetEventHandler RequestCloseWorksheet;

        event WorksheetNameChangedEventHandler WorksheetNameChanged;

        event AddNewWorksheetEventHandler AddNewWorksheet;

        String WorksheetName { get; set; }

        bool RenameAllowed { get; }

        /// <summary>
        /// Returns a bool, so the worksheet reports an outcome instead of simply closing.
        /// </summary>
        bool CloseWorksheet();

        bool CanBeSavedInLayout { get; }

        bool IsAddedToProject { get; set; }

        Guid ControlID { get; }

        void SaveToXML(XmlElement parentXMLElement);

        void LoadFromXML(XmlElement parentXMLElement);

        HHRibbonBar[] GetRibbonBars();

        /// <summary>
        /// Returns DotNetBar ribbon bars, while GetRibbonBars returns the HHRibbonBar descriptions.
        /// </summary>
        DevComponents.DotNetBar.RibbonBar[] GetRibbonBar();

        Icon WorksheetIcon { get; }

        Control WorksheetControl { get; }

        IProjectObject GetWorksheetProjectControl();
    }
}
