/*
 * Places an existing project object under a parent, given by string id, with a display name; all
 * three are fixed at construction.
 */
using BeldeVel.ProjectFramework.Definitions;
using System;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class ProjectItemDescriptor
    {
        public string Name { get; }
        public string ParentId { get; }
        public IProjectObject ProjectItem { get; }

        public ProjectItemDescriptor(String aName, String aParentId, IProjectObject aProjectItem)
        {
            Name = aName;
            ParentId = aParentId;
            ProjectItem = aProjectItem;
        }
    }
}
