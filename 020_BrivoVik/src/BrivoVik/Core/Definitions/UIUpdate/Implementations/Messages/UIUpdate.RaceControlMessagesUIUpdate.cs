    /*
     * Defines a UI update message holding one race control text with its session time and time of
     * day, addressed to item "All". One constructor sets only the three message values and passes
     * the single-argument base constructor. The other also takes a target control and a flag for
     * flashing new messages, and always passes Guid.Empty as sender. Clone goes through the second
     * constructor, so a copy keeps the target and flag.
     */
    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    using System;
    using Newtonsoft.Json;

    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

    public class RaceControlUIUpdateMessage : BaseUIUpdateMessage
    {
        [JsonProperty(PropertyName="mt")]
        public double MessageTime {get; set;}

        [JsonProperty(PropertyName="mdt")]
        public double MessageDayTime {get; set;}

        [JsonProperty(PropertyName="ms")]
        public string MessageString {get; set;}

        /// <summary>
        /// This property has no JsonProperty attribute, unlike the three above, so it is serialized
        /// as FlashForNew; it stays false when the three-value constructor is used.
        /// </summary>
        public bool FlashForNew {get; set;}

        /// <summary>
        /// This constructor passes an empty item ID, whereas both full constructors pass "All".
        /// </summary>
        public RaceControlUIUpdateMessage () : base("") { /*for serialization*/ }

        /// <summary>
        /// Note the argument order: the message string comes between the two times here but last of
        /// the three in the other constructor, and both times are doubles, so a swap still
        /// compiles.
        /// </summary>
        public RaceControlUIUpdateMessage (double aMessageTime, 
                                           string aMessageString, 
                                           double aMessageDayTime) :
                                            base("All")
        {
            MessageString = aMessageString;
            MessageTime = aMessageTime;
            MessageDayTime = aMessageDayTime;
        }

        public RaceControlUIUpdateMessage (Guid aTargetControlID, 
                                           double aMessageTime, 
                                           double aMessageDayTime,
                                           string aMessageString,
                                           bool aFlashForNew) :
                                            base("All", 
                                                 aTargetControlID, 
                                                 Guid.Empty)
        {
            MessageString = aMessageString;
            MessageTime = aMessageTime;
            MessageDayTime = aMessageDayTime;
            FlashForNew = aFlashForNew;
        }

        public override IUIUpdateMessage Clone ()
        {
            // The copy is addressed to "All" with Guid.Empty as sender, whatever item ID or sender
            // the source held.
            return new RaceControlUIUpdateMessage (TargetControlID, 
                                                   MessageTime, 
                                                   MessageDayTime,
                                                   MessageString,
                                                   FlashForNew);
        }
    }
