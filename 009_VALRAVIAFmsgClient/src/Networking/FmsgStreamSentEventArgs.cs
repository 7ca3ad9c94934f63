using System;
using VALRAVIA.Fmsg.Protocol;

namespace VALRAVIA.Fmsg.Networking
{
    /// <summary>
    /// The very instance that was written to the stream.
    /// </summary>
    public class FmsgStreamSentEventArgs : EventArgs
    {
        public FmsgStreamSentEventArgs(FmsgMessage message)
        {
            Message = message;
        }

        public FmsgMessage Message { get; }
    }
}
