using BeldeVel.ProjectFramework.Definitions;
using System;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    /// <summary>
    /// Payload of IBrivoVikPlugin.AddNewProjectItem. The properties stay settable, so a handler can
    /// change them after construction.
    /// </summary>
    public class CreateNewProjectObjectEventArgs : EventArgs
    {
        public CreateNewProjectObjectEventArgs(Type aProjectObjectType, String aParentFolderID, String aDefaultName)
        {
            ProjectObjectType = aProjectObjectType;
            ParentFolderID = aParentFolderID;
            DefaultName = aDefaultName;
        }

        public Type ProjectObjectType { get; set; }

        public String ParentFolderID { get; set; }

        public String DefaultName { get; set; }
    }
}
