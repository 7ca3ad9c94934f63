/*
 * A UI update control takes update messages one at a time, returns the messages it broadcasts, the
 * messages that initialize a given target control, and its database requests and messages, and
 * paints itself from the session status and a flash flag.
 */
using System;
using System.Collections.Generic;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

namespace BrivoVik.Core.Definitions.UIUpdate.Interfaces
{
    public interface IUIUpdateControl
    {
        Guid ControlID { get; }
        bool RunsInUIThread { get; }
        bool UseBulkInitialization { get; }
        bool RequiresPaint { get; }
        /// <summary>
        /// ReinitializationFlag is the only member that callers can set.
        /// </summary>
        bool ReinitializationFlag { get; set; }
        void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage);
        List<IUIUpdateMessage> BroadcastUIUpdateMessages();
        List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID);
        DatabaseRequest[] GetDatabaseRequests();
        List<IUIDbMessage> GetDatabaseMessages();
        void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag);
    }
}
