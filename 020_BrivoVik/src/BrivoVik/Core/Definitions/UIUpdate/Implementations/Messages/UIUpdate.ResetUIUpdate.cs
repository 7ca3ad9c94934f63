    /*
     * Defines a reset UI update addressed to item "All" that carries only a target control; Clone
     * rebuilds it from that target with Guid.Empty as sender.
     */
    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
    using System;
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
    using Newtonsoft.Json;

    public class ResetUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// The parameterless constructor also uses "All" as item ID, matching the targeted
        /// constructor.
        /// </summary>
        public ResetUIUpdateMessage () : base ("All") { /*for serialization*/ }

        public ResetUIUpdateMessage (Guid aTargetControl) : 
            base ("All", 
                  aTargetControl,
                  Guid.Empty)
        {
        }

        public override IUIUpdateMessage Clone ()
        {
            return new ResetUIUpdateMessage (myTargetControlID);
        }
    }
