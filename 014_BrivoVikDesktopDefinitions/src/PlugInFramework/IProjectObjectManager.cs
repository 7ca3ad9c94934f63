/*
 * Supplies a plugin's project metadata as four lists: properties per object type, organizational
 * nodes, folders and items.
 */
using System;
using System.Collections.Generic;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public interface IProjectObjectManager
    {
        List<KeyValuePair<Type, IProjectObjectProperties>> GetProjectObjectPropertiesCollection();
        List<OrganizationalNodeDescriptor> GetOrganizationalNodes();
        List<ProjectFolderDescriptor> GetProjectFolders();
        List<ProjectItemDescriptor> GetProjectItems();
    }
}
