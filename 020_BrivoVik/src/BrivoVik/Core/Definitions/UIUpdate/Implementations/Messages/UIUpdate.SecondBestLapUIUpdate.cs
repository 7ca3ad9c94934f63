    /*
     * Defines a UI update message for a car's second-best lap time, addressed to item "All" with
     * the car and category held as separate properties. The full constructor passes Guid.Empty as
     * sender, and Clone rebuilds the message from the target control, car, category and lap time.
     */
    using System;
    using Newtonsoft.Json;

    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    public class SecondBestLapUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// The car is kept here under "cid" because the item ID is always "All" for messages built
        /// by the full constructor.
        /// </summary>
        [JsonProperty(PropertyName="cid")]
        public string CarID {get; set;}

        /// <summary>
        /// This property has no JsonProperty attribute and is serialized under its full name,
        /// unlike CarID and LapTime.
        /// </summary>
        public string CategoryID {get; set;}
    
        [JsonProperty(PropertyName="lt")]
        public double LapTime { get; set; }

        /// <summary>
        /// The item ID is an empty string here rather than "All".
        /// </summary>
        public SecondBestLapUIUpdateMessage () : base ("") { /*for serialization*/ }

        public SecondBestLapUIUpdateMessage (Guid aTargetControlID, 
                                             string aCarID, 
                                             string aCategoryID,
                                             double aLapTime) :
                                    base ("All",
                                          aTargetControlID,
                                          Guid.Empty)
        {
            CarID = aCarID;
            CategoryID = aCategoryID;
            LapTime = aLapTime;
        }

        public override IUIUpdateMessage Clone ()
        {
            // The copy carries Guid.Empty as sender.
            return new SecondBestLapUIUpdateMessage (myTargetControlID, 
                                                     CarID,
                                                     CategoryID,
                                                     LapTime);
        }
    }
