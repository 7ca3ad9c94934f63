    /*
     * Defines a UI update message that sets one numeric tag value, identified by a tag type ID, on
     * a stint. It passes item, target and sender IDs to the base, and Clone copies them, the stint
     * ID, the tag type and the value into a new instance.
     */
    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    using System;
    using BrivoVik.Core.Definitions.DataContainers;
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
    using Newtonsoft.Json;

    public class StintNumericTagUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// None of these properties has a JsonProperty attribute, so each is serialized under its
        /// full name.
        /// </summary>
        public Guid StintID {get; set;}

        public Guid TagTypeID {get; set;}

        public double TagValue {get; set;}

        /// <summary>
        /// aStintID and aTagTypeID are adjacent Guid arguments, and so are the target and sender
        /// IDs, so a swap still compiles.
        /// </summary>
        public StintNumericTagUIUpdateMessage (string anID, 
                                      Guid aTargetControlID, 
                                      Guid aSenderID,
                                      Guid aStintID, 
                                      Guid aTagTypeID, 
                                      double aTagValue) : base (anID, aTargetControlID, aSenderID)
        {
            StintID = aStintID;
            TagTypeID = aTagTypeID;
            TagValue = aTagValue;
        }

        public override IUIUpdateMessage Clone ()
        {
            return new StintNumericTagUIUpdateMessage (myItemID, myTargetControlID, SenderID, StintID, 
                                              TagTypeID, TagValue);
        }
    }
