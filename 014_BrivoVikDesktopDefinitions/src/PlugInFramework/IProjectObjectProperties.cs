/*
 * Describes one project object type: file extension, parent folder id, icon and image, context
 * menu, a factory for new objects, and a lookup from an object to its worksheet control.
 */
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Desktop.Definitions.Worksheet;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public interface IProjectObjectProperties
    {
        ContextMenuStrip ContextMenu { get; }
        string FileExtension { get; }

        string ParentFolderId { get; }
        Icon Icon { get; }
        Image Image_16 { get; }

        Func<IProjectObject> NewObjectCreator { get; }

        Func<IProjectObject, IWorksheetControl> GetWorksheetControlForProjectControl { get; }
    }
}
