/*
 * IProjectObjectProperties whose constructor stores every value as given, with no defaults or null
 * checks.
 */
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Desktop.Definitions.Worksheet;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class ProjectObjectProperties : IProjectObjectProperties
    {
        /// <summary>
        /// The order is extension, Image_16, icon, creator, context menu, worksheet lookup, then
        /// parent folder id. The first and last are both strings, so swapping them still compiles;
        /// every other argument has its own distinct type.
        /// </summary>
        public ProjectObjectProperties(String aFileExtension, Image anImage_16, Icon anIcon, Func<IProjectObject> aNewObjectCreator, ContextMenuStrip aContextMenu, Func<IProjectObject, IWorksheetControl> aGetWorksheetControlForProjectControl, String aParentFolderId)
        {
            FileExtension = aFileExtension;
            Image_16 = anImage_16;
            Icon = anIcon;
            NewObjectCreator = aNewObjectCreator;
            ContextMenu = aContextMenu;
            GetWorksheetControlForProjectControl = aGetWorksheetControlForProjectControl;
            ParentFolderId = aParentFolderId;
        }

        public string FileExtension { get; }

        public Image Image_16 { get; }

        public Icon Icon { get; }

        public Func<IProjectObject> NewObjectCreator { get; }
        public ContextMenuStrip ContextMenu { get; }

        public Func<IProjectObject, IWorksheetControl> GetWorksheetControlForProjectControl { get; }

        public string ParentFolderId { get; }
    }
}
