    /*
     * Defines a UI update message for a car's push-to-pass state: session time, remaining uses,
     * remaining uses in the current event and whether it is active. Each of the four values is
     * nullable, so a message can leave any of them unset. The full constructor always gives the
     * base Guid.Empty as sender.
     */
    using System;
    using Newtonsoft.Json;
    using BrivoVik.Core.Definitions.Enums;
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    public class PushToPassUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// None of these properties has a JsonProperty attribute, so each is serialized under its
        /// own property name.
        /// </summary>
        public double? SessionTime { get; set; }
        
        public int? RemainingP2P { get; set; }
        
        public int? RemainingPushToPassInCurrentEvent { get; set; }
        
        public bool? PushToPassActive { get; set; }

        
        /// <summary>
        /// The item ID is an empty string and all four values start as null.
        /// </summary>
        public PushToPassUIUpdateMessage () : base ("") { /*for serialization*/ }

        public PushToPassUIUpdateMessage (string anID, 
                                          Guid aTargetControlID, 
                                          double? aSessionTime,
                                          int? aRemainingP2P,
                                          int? remainingPushToPassInCurrentEvent, 
                                          bool? pushToPassActive) : base (anID, aTargetControlID, Guid.Empty)
        {
            SessionTime = aSessionTime;
            RemainingP2P = aRemainingP2P;
            RemainingPushToPassInCurrentEvent = remainingPushToPassInCurrentEvent;
            PushToPassActive = pushToPassActive;
        }

        public override IUIUpdateMessage Clone ()
        {
            // Null values are passed through unchanged, so the copy leaves the same values unset
            // as the source.
            return new PushToPassUIUpdateMessage (myItemID,
                                                  myTargetControlID,
                                                  SessionTime,
                                                  RemainingP2P,
                                                  RemainingPushToPassInCurrentEvent,
                                                  PushToPassActive);
        }
    }
