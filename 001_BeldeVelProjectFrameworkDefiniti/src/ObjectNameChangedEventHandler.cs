namespace BeldeVel.ProjectFramework.Definitions;

/// <summary>
/// Raised by a project object when its name changes, with the new name.
/// </summary>
public delegate void ObjectNameChangedEventHandler(object sender, string aNewName);
