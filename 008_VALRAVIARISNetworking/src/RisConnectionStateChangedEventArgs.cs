/*
 * An immutable pair of the new connection state and its reason text, published by RisConnection on
 * each state change. The one-argument constructor uses an empty message.
 */
using System;

namespace VALRAVIA.RIS.Networking
{
    public class RisConnectionStateChangedEventArgs : EventArgs
    {
        public RisConnectionStateChangedEventArgs(RisConnectionState state, string message)
        {
            State = state;
            Message = message;
        }

        public RisConnectionStateChangedEventArgs(RisConnectionState state) : this(state, string.Empty)
        {
        }

        public RisConnectionState State { get; }

        public string Message { get; }
    }
}
