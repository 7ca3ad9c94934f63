/*
 * Timing message tagged "$RS" that signals a session reset. Its one setting, CreateNewSession,
 * starts true.
 */
using System;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("$RS")]
    public class SessionResetUpdateMessage : BaseTimingMessage
    {
        public override string SerializeMessage()
        {
            throw new NotImplementedException();
        }

        public override bool DeserializeMessage(string[] messageParams)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Stamps the message with DateTime.Now, which is local time, at construction. The other
        /// constructor takes the time from the caller.
        /// </summary>
        public SessionResetUpdateMessage() : base(DateTime.Now) { }
        public SessionResetUpdateMessage(DateTime messageReceiveTime) : base(messageReceiveTime) { }
        /// <summary>
        /// Neither constructor takes this value, so it can only be turned off by assigning false
        /// after construction.
        /// </summary>
        public bool CreateNewSession { get; set;} = true;
    }
}
