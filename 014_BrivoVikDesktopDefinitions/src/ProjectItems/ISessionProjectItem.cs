/*
 * Read-only view of a session project item: report name, session id and name, start time and
 * protocol id.
 */
using System;

namespace BrivoVik.Desktop.Definitions.ProjectItems
{
    public interface ISessionProjectItem
    {
        String ReportName { get; }
        Guid SessionID { get; }

        String SessionName { get; }

        DateTime SessionStartTime { get; }

        Guid SessionProtocolID { get; }
    }
}
