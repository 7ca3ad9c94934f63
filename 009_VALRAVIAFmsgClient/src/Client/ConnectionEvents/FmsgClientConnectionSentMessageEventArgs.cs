using System;
using VALRAVIA.Fmsg.Protocol;

namespace VALRAVIA.Fmsg.Client.ConnectionEvents
{
    /// <summary>
    /// Carries the very instance that was sent, so a sender can match it by reference.
    /// </summary>
    public class FmsgClientConnectionSentMessageEventArgs : EventArgs
    {
        public FmsgClientConnectionSentMessageEventArgs(FmsgMessage message)
        {
            Message = message;
        }

        public FmsgMessage Message { get; }
    }
}
