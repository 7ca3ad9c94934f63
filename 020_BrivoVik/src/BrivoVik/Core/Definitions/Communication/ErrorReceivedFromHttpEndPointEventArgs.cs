/*
 * Event data holding the text an HTTP endpoint sent back as an error; it can be replaced after
 * construction.
 */
using System;

namespace BrivoVik.Core.Definitions.Communication
{
    public class ErrorReceivedFromHttpEndPointEventArgs : EventArgs
    {
        public ErrorReceivedFromHttpEndPointEventArgs(string aMessage)
        {
            this.MessageFromServer = aMessage;
        }

        public string MessageFromServer { get; set; }
    }
}
