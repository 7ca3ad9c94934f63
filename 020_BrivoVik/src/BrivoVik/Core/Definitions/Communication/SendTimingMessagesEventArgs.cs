/*
 * Event data carrying an array of timing messages; the array reference is kept as passed and
 * cannot be replaced.
 */
using GalveZa.Core.Definitions.Communication.Messages;
using System;

namespace BrivoVik.Core.Definitions.Communication
{
    public class SendTimingMessagesEventArgs : EventArgs
    {
        public SendTimingMessagesEventArgs(BaseTimingMessage[] timingMessages)
        {
            this.TimingMessages = timingMessages;
        }

        public BaseTimingMessage[] TimingMessages { get; }
    }
}
