/*
 * Wraps one received protocol message so that it can travel as an ISdkMessage.
 */
using VALRAVIA.Fmsg.Protocol;

namespace VALRAVIA.RIS.Networking
{
    internal class FmsgRecvMsg : ISdkMessage
    {
        public readonly FmsgMessage Message;

        public FmsgRecvMsg(FmsgMessage message)
        {
            Message = message;
        }
    }
}
