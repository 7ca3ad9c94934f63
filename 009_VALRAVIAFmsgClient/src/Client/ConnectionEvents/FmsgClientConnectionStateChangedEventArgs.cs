using System;

namespace VALRAVIA.Fmsg.Client.ConnectionEvents
{
    /// <summary>
    /// The new state of the connection and the text that came with the change (empty when none).
    /// </summary>
    public class FmsgClientConnectionStateChangedEventArgs : EventArgs
    {
        public FmsgClientConnectionStateChangedEventArgs(FmsgClientConnectionState state, string message)
        {
            State = state;
            Message = message ?? string.Empty;
        }

        public FmsgClientConnectionState State { get; }

        public string Message { get; }
    }
}
