/*
 * Lets an object ask for a project item to be deleted by raising an event whose arguments carry
 * the node as an untyped object.
 */
using BeldeVel.ProjectFramework.Definitions;
using System;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public interface IDeleteProjectItemRequester
    {
        event EventHandler<RequestDeleteProjectItemEventArgs> RequestDeleteProjectItem;
    }

    public class RequestDeleteProjectItemEventArgs : EventArgs
    {
        public RequestDeleteProjectItemEventArgs(Object projectNode)
        {
            ProjectNode = projectNode;
        }

        public Object ProjectNode { get; }
    }
}
