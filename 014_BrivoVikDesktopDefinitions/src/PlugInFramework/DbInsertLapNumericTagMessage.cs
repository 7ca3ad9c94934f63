/*
 * Re-exposes the core lap numeric tag insert message under the same name in this namespace,
 * passing lap id, tag id and value straight to the base constructor.
 */
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using System;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class DbInsertLapNumericTagMessage : BrivoVik.Core.Definitions.UIUpdate.Database.DbInsertLapNumericTagMessage
    {
        public DbInsertLapNumericTagMessage(Guid lapId, string lapTagId, double value) : base(lapId, lapTagId, value)
        {

        }
    }
}
