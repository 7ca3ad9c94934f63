using BrivoVik.Core;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.DAL;
using BrivoVik.DAL.Entities;
using BrivoVik.Desktop.Definitions.Worksheet;
using BeldeVel.ProjectFramework.Definitions;
using System;
using System.Collections.Generic;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    /// <summary>
    /// Contract every plugin implements. BrivoVikContextFactory and OpenProjectObject are
    /// write-only, so a plugin must keep the delegates it is given in order to use them later.
    /// </summary>
    public interface IBrivoVikPlugin
    {
        /// <summary>
        /// Carries the new worksheet control and an untyped TargetWorkbook that handlers must cast
        /// themselves.
        /// </summary>
        event EventHandler<NewWorksheetEventArgs> AddNewWorksheet;

        /// <summary>
        /// Carries the type, the parent folder ID and the proposed name of the project object to
        /// create.
        /// </summary>
        event EventHandler<CreateNewProjectObjectEventArgs> AddNewProjectItem;

        String Name { get; }

        Guid PluginID { get; }

        IOptionsObject Options { get; }


        /// <summary>
        /// Returns a ribbon definition. Ribbons can be included in existing or create new ribbon tabs.
        /// </summary>
        List<HHRibbonTab> GetRibbonTabs();

        /// <summary>
        /// Returns a project object manager. This object contains meta data of the project objects like organizational nodes, ...
        /// </summary>
        IProjectObjectManager GetProjectObjectManager();

        /// <summary>
        /// Returns a worksheet control manager-. This object contains meta data of the worksheet controls.
        /// </summary>
        IWorksheetControlManager GetWorksheetControlManager();

        /// <summary>
        /// Returns meta data defintions of the data importers
        /// </summary>
        List<Type> GetDataImporters();

        /// <summary>
        /// Returns Message Parsers that should be used by file datasources.
        /// </summary>
        List<MessageParserDefinition> GetMessageParsers();

        /// <summary>
        /// Returns a list of the available background UIUpdateControls
        /// </summary>
        List<IUIUpdateControl> GetAllBackgroundUIUpdateControls();

        /// <summary>
        /// Setter to get access to HHTiminContext factory.
        /// </summary>
        Func<IBrivoVikContext> BrivoVikContextFactory { set; }

        /// <summary>
        /// Setter to get access to OpenProjectObject method, can be used to get for example a sesison from a report.
        /// </summary>
        Func<String, IProjectObject> OpenProjectObject { set; }

        /// <summary>
        /// Method is called by the host just before BrivoVik quits.
        /// </summary>
        void SoftwareClosing();

        /// <summary>
        /// The assembly will be loaded anyways. But if the plugin should be included in the menu it requires a license.
        /// </summary>
        bool LoadSuccessful { get; }

        /// <summary>
        /// Numeric lap tag definitions, each identified by its Guid and labelled by DisplayName.
        /// </summary>
        List<LapNumericTagItemDefinition> LapNumericTagsDefinitions { get; }
    }
}
