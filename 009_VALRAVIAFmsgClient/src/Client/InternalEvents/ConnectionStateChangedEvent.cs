/*
 * Carries a stream state and its text to the connection loop; a null text is stored as empty, so
 * handlers can read Message without a null check.
 */
using VALRAVIA.Fmsg.Networking;

namespace VALRAVIA.Fmsg.Client.InternalEvents
{
    /// <summary>
    /// A state change reported by the stream.
    /// </summary>
    internal class ConnectionStateChangedEvent : IFmsgClientConnectionEvent
    {
        public ConnectionStateChangedEvent(FmsgStreamState state, string message)
        {
            State = state;
            Message = message ?? string.Empty;
        }

        public FmsgStreamState State { get; }
        public string Message { get; }
    }
}
