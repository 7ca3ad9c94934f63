/*
 * One connection's entry in a connection-changed event, holding its ID, status and message exactly
 * as passed. It derives from EventArgs, and the connection-changed arguments carry a list of these
 * items.
 */
using System;

namespace BrivoVik.Core.Definitions.Communication
{
    public class CommunicationInterfaceConnectionStatusChangedItem : EventArgs
    {
        public CommunicationInterfaceConnectionStatusChangedItem(eCommunicationInterfaceStatus aStatus, string aConnectionID, string aMessage)
        {
            this.ConnectionStatus = aStatus;
            this.Message = aMessage;
            this.ConnectionID = aConnectionID;
        }
        public string Message { get; set; }
        public string ConnectionID { get; set; }
        public eCommunicationInterfaceStatus ConnectionStatus { get; set; }
    }
}
