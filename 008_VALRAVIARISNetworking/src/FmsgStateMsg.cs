/*
 * Carries a messaging-layer connection state as an ISdkMessage, fixed when the object is built.
 */
using VALRAVIA.Fmsg.Messages;

namespace VALRAVIA.RIS.Networking
{
    internal class FmsgStateMsg : ISdkMessage
    {
        public readonly ConnectionState ConnectionState;

        public FmsgStateMsg(ConnectionState connectionState)
        {
            ConnectionState = connectionState;
        }
    }
}
