/*
 * Event data that carries a project object and the name it should be added under, both fixed at
 * construction.
 */
using System;

namespace BeldeVel.ProjectFramework.Definitions;

public class AddObjectToProjectEventArgs(IProjectObject anObjectToAdd, string anObjectName) : EventArgs
{
    public string ObjectName { get; } = anObjectName;

    public IProjectObject ObjectToAdd { get; } = anObjectToAdd;
}
