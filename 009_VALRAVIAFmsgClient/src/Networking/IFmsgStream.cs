using System;
using VALRAVIA.Fmsg.Protocol;

namespace VALRAVIA.Fmsg.Networking
{
    /// <summary>
    /// A framed message stream over one connection. Connect only starts the attempt; progress
    /// arrives through StateChanged. MessageReceived says that messages are waiting.
    /// </summary>
    public interface IFmsgStream : IDisposable
    {
        event EventHandler<FmsgStreamStateChangedEventArgs> StateChanged;
        event EventHandler MessageReceived;
        event EventHandler<FmsgStreamSentEventArgs> MessageSent;

        void Connect(string networkAddr, int port, bool secureConnection);
        void Disconnect();
        bool TrySend(FmsgMessage message);
    }
}
