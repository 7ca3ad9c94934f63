    /*
     * Defines a session-reset UI update addressed to item "All"; it carries no data beyond a
     * target control, and Clone keeps only that target, with Guid.Empty as sender.
     */
    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
    using System;
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
    using Newtonsoft.Json;

    public class ResetSessionUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// Unlike most messages here, the parameterless constructor also uses "All" as item ID.
        /// </summary>
        public ResetSessionUIUpdateMessage () : base ("All") { /*for serialization*/ }

        public ResetSessionUIUpdateMessage (Guid aTargetControl) : 
            base ("All", 
                  aTargetControl,
                  Guid.Empty)
        {
        }

        public override IUIUpdateMessage Clone ()
        {
            return new ResetSessionUIUpdateMessage (myTargetControlID);
        }
    }
