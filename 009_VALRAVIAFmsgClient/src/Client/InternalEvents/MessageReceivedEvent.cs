using System.Collections.Generic;
using VALRAVIA.Fmsg.Protocol;

namespace VALRAVIA.Fmsg.Client.InternalEvents
{
    /// <summary>
    /// Every message the stream held when it reported a receive, oldest first.
    /// </summary>
    internal class MessageReceivedEvent : IFmsgClientConnectionEvent
    {
        public MessageReceivedEvent(IEnumerable<FmsgMessage> messages)
        {
            Messages = messages;
        }

        public IEnumerable<FmsgMessage> Messages { get; }
    }
}
