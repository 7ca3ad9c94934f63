/*
 * Event data for StateChanged: a stream state plus its text, with a null text stored as empty.
 */
using System;

namespace VALRAVIA.Fmsg.Networking
{
    public class FmsgStreamStateChangedEventArgs : EventArgs
    {
        public FmsgStreamStateChangedEventArgs(FmsgStreamState state, string message)
        {
            State = state;
            Message = message ?? string.Empty;
        }

        public FmsgStreamState State { get; }

        public string Message { get; }
    }
}
