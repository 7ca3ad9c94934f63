/*
 * Queued event carrying one FmsgMessage; the loop picks its handler by this runtime type.
 */
using VALRAVIA.Fmsg.Protocol;

namespace VALRAVIA.Fmsg.Client.InternalEvents
{
    internal class MessageSentEvent : IFmsgClientConnectionEvent
    {
        public MessageSentEvent(FmsgMessage message)
        {
            Message = message;
        }

        public FmsgMessage Message { get; }
    }
}
