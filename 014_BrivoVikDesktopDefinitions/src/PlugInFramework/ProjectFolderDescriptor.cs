/*
 * Project folder entry with a name, its own Id and a ParentId string, all fixed at construction.
 */
using BeldeVel.ProjectFramework.Definitions;
using System;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class ProjectFolderDescriptor
    {
        public string Name { get; }
        public string Id { get; }
        public string ParentId { get; }
        public ProjectFolderChildSortMode ChildSortMode { get; }

        /// <summary>
        /// When the last argument is left out, the child sort mode is Alphabetical.
        /// </summary>
        public ProjectFolderDescriptor(String aName, String anId, String aParentId, ProjectFolderChildSortMode aChildSortMode = ProjectFolderChildSortMode.Alphabetical)
        {
            Name = aName;
            Id = anId;
            ParentId = aParentId;
            ChildSortMode = aChildSortMode;
        }
    }
}
