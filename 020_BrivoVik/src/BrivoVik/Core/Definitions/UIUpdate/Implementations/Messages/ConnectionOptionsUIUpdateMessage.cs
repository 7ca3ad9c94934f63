/*
 * Wraps a string-to-string dictionary of connection options as a UI update message with an empty
 * first base argument.
 */
using System.Collections.Generic;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BeldeVel.Core;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class ConnectionOptionsUIUpdateMessage : BaseUIUpdateMessage
    {
        public Dictionary<string, string> ConnectionOptions { get; }

        public ConnectionOptionsUIUpdateMessage(Dictionary<string, string> connectionOptions) : base("")
        {
            ConnectionOptions = connectionOptions;
        }

        /// <summary>
        /// The copy shares the same dictionary instance; there is no parameterless constructor.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new ConnectionOptionsUIUpdateMessage(ConnectionOptions);
        }
    }
}
