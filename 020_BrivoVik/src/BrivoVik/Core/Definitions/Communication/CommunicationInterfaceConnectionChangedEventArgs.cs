/*
 * Event data for a connection change: a protocol name and a list of per-connection status items,
 * both stored as the constructor receives them and both still settable afterwards.
 */
using System;
using System.Collections.Generic;

namespace BrivoVik.Core.Definitions.Communication
{
    public class CommunicationInterfaceConnectionChangedEventArgs : EventArgs
    {
        public CommunicationInterfaceConnectionChangedEventArgs(List<CommunicationInterfaceConnectionStatusChangedItem> aStatuses, string aProtocolName)
        {
            this.Statuses = aStatuses;
            this.ProtocolName = aProtocolName;
        }
        public List<CommunicationInterfaceConnectionStatusChangedItem> Statuses { get; set; }
        public string ProtocolName { get; set; }
    }
}
