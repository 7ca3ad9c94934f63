/*
 * IProjectObjectManager that hands back the four lists it was built with. Nothing is copied or
 * checked, so each getter returns the caller's own list instance. Later changes to that list, by
 * either side, are seen by everyone holding it, and a null argument comes back as null.
 */
using BeldeVel.ProjectFramework.Definitions;
using System;
using System.Collections.Generic;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class ProjectObjectManager : IProjectObjectManager
    {
        private List<OrganizationalNodeDescriptor> _organizationalNodes;
        private List<ProjectFolderDescriptor> _projectFolders;
        private List<ProjectItemDescriptor> _projectItems;
        private List<KeyValuePair<Type, IProjectObjectProperties>> _projectObjectProperties;

        public List<OrganizationalNodeDescriptor> GetOrganizationalNodes()
        {
            return _organizationalNodes;
        }

        public List<ProjectFolderDescriptor> GetProjectFolders()
        {
            return _projectFolders;
        }

        public List<KeyValuePair<Type, IProjectObjectProperties>> GetProjectObjectPropertiesCollection()
        {
            return _projectObjectProperties;
        }

        public List<ProjectItemDescriptor> GetProjectItems()
        {
            return _projectItems;
        }

        /// <summary>
        /// Arguments fill the fields in the same order as the getters they back, and each list is
        /// stored as passed.
        /// </summary>
        public ProjectObjectManager(List<OrganizationalNodeDescriptor> anOrganizationalNodes, List<ProjectFolderDescriptor> aProjectFolders, List<ProjectItemDescriptor> aProjectItems, List<KeyValuePair<Type, IProjectObjectProperties>> aProjectObjectProperties)
        {
            _organizationalNodes = anOrganizationalNodes;
            _projectFolders = aProjectFolders;
            _projectItems = aProjectItems;
            _projectObjectProperties = aProjectObjectProperties;
        }
    }
}
