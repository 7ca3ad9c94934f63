/*
 * Contract for an object held in a project: it reports property changes, raises AddObjectToProject
 * to ask to be added and ObjectNameChanged on rename, saves and loads itself through a file path
 * or an XML element, can be cloned, and supplies a worksheet control, icon and ribbon bars.
 */
#region Directives

using System;
using System.ComponentModel;
using System.Drawing;
using System.Xml;

#endregion

namespace BeldeVel.ProjectFramework.Definitions;

public interface IProjectObject : INotifyPropertyChanged
{
    event EventHandler<AddObjectToProjectEventArgs> AddObjectToProject;

    event ObjectNameChangedEventHandler ObjectNameChanged;

    Guid InMemoryID { get; set; }

    bool UpdatedSinceOpen { get; set; }

    string Name { get; set; }

    bool KeepOpen { get; }

    bool IsAddedToProject { get; set; }

    bool CanBeSavedInLayout { get; }

    bool RenameAllowed { get; }

    string WorksheetName { get; set; }

    Icon WorksheetIcon { get; }

    /// <summary>
    /// Load returns a bool, while Save returns nothing.
    /// </summary>
    bool Load(string filePath);

    void Save(string filePath);

    void LoadFromXML(XmlElement parentXMLElement);

    void SaveToXML(XmlElement parentXMLElement);

    IProjectObject Clone();

    IProjectObject GetWorksheetProjectControl();

    DevComponents.DotNetBar.RibbonBar[] GetRibbonBar();

    void RaiseAddObjectToProjectEvent();

    bool CloseWorksheet();
}
