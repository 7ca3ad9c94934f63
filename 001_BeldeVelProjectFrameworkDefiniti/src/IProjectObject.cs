#region Directives

using System;

#endregion

namespace BeldeVel.ProjectFramework.Definitions;

public interface IProjectObject
{
    event EventHandler<AddObjectToProjectEventArgs> AddObjectToProject;

    /// <summary>
    /// The identity has a setter, so whoever holds the object can reassign it after construction.
    /// </summary>
    Guid InMemoryID { get; set; }

    bool UpdatedSinceOpen { get; set; }

    string Name { get; set; }

    bool KeepOpen { get; }

    bool Load(string filePath);

    void Save(string filePath);
}
