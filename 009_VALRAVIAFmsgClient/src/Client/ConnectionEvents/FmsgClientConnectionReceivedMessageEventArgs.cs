/*
 * Event data holding one received FmsgMessage, set in the constructor and read-only afterwards.
 */
using System;
using VALRAVIA.Fmsg.Protocol;

namespace VALRAVIA.Fmsg.Client.ConnectionEvents
{
    /// <summary>
    /// One message received by the connection.
    /// </summary>
    public class FmsgClientConnectionReceivedMessageEventArgs : EventArgs
    {
        public FmsgClientConnectionReceivedMessageEventArgs(FmsgMessage message)
        {
            Message = message;
        }

        public FmsgMessage Message { get; }
    }
}
