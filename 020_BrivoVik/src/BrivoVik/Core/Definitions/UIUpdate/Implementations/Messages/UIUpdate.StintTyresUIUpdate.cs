    /*
     * Defines a UI update message that carries a stint's tyre set for a car, along with the
     * stint's ID and index. It is the only message here passing a list of blacklisted IDs to the
     * base, alongside item, target and sender IDs. Clone hands the current StintTyreSet and
     * BlackListedIDs values to the constructor as they are, with the stint ID, index, target and
     * sender.
     */
    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    using System;
    using BrivoVik.Core.Definitions.DataContainers;
    using BrivoVik.Core.Definitions.Enums;
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
    using Newtonsoft.Json;

    public class StintTyresUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// None of these properties has a JsonProperty attribute, so each is serialized under its
        /// full name.
        /// </summary>
        public Guid StintID { get; set; }

        public StintTyreSet StintTyreSet { get; set; }

        public int StintIndex { get; set;}

        /// <summary>
        /// The item ID is an empty string, StintID is Guid.Empty and StintIndex is 0.
        /// </summary>
        public StintTyresUIUpdateMessage () : base ("") { /*for serialization*/ }

        /// <summary>
        /// The stint ID, target control ID and sender ID are all Guid arguments, with the last two
        /// adjacent, so misordering them compiles silently; the target is the fifth argument here,
        /// not the second as in most other messages.
        /// </summary>
        public StintTyresUIUpdateMessage (string aCarID, 
                                          Guid aStintID, 
                                          int stintIndex,
                                          StintTyreSet aStintTyreSet, 
                                          Guid aTargetControlID, 
                                          Guid aSenderID, 
                                          Guid[] aBlackListedIDs) : base (aCarID, 
                                                                          aTargetControlID, 
                                                                          aSenderID, 
                                                                          aBlackListedIDs)
        {
            StintID = aStintID;
            StintTyreSet = aStintTyreSet; 
            StintIndex = stintIndex;
        }

        public override IUIUpdateMessage Clone ()
        {
            return new StintTyresUIUpdateMessage (myItemID, 
                                                  StintID,
                                                  StintIndex,
                                                  StintTyreSet, 
                                                  myTargetControlID, 
                                                  SenderID, 
                                                  BlackListedIDs);
        }
    }
