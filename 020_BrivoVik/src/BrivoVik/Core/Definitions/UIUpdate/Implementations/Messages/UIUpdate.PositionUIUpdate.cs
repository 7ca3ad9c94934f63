    /*
     * Defines a UI update message that carries one car's position, the kind of position it is,
     * where the update applies and how many places were gained. The full constructor fills these
     * four values and always passes Guid.Empty to the base as sender. Clone rebuilds a copy
     * through that same constructor from the item ID, the target control ID and the four values.
     */
    using System;
    using Newtonsoft.Json;

    using BrivoVik.Core.Definitions.Enums;
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    public class PositionUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// Members have implicit values counting up from 0 in declared order, so inserting or
        /// reordering a member changes the number of every member after it.
        /// </summary>
        public enum PositionType
        {
            Overall,
            Category,
            Position,
            OAP,
            OwnPosition,
            PositionInClass,
            ClassPosition,
            OverallPosition,
            ClassOverall,
            SpecialClassPosition,
            Class,
            Normal,
            InClass,
            PositionOverall,
            PositionClass,
            ePositionUpdate_Overall,
            ePositionUpdate_Class,
            PositionInCategory,
        }

        public enum PositionUpdateLocationEnum
        {
            Lap,
            Sector,
            eOSD,
            eTimingPage,
            Finished,
            AtSector,
            Leaderboard,
            AllLocations,
            ClassOnly,
        }

        /// <summary>
        /// The value is serialized under the short name "p"; PosType and PositionsGained use "pt"
        /// and "pg", while PositionUpdateLocation has no attribute and keeps its full property
        /// name.
        /// </summary>
        [JsonProperty(PropertyName="p")]
        public int Position { get; set; }

        [JsonProperty(PropertyName="pt")]
        public PositionType PosType { get; set; }

        public PositionUpdateLocationEnum PositionUpdateLocation {
            get;
            set;
        }

        [JsonProperty(PropertyName="pg")]
        public int PositionsGained {get; set;}

        /// <summary>
        /// The item ID is an empty string here and PositionsGained stays 0, not the int.MaxValue
        /// that the full constructor uses when the argument is omitted.
        /// </summary>
        public PositionUIUpdateMessage () : base ("")
        {
            // for serialization
        }

        /// <summary>
        /// If the caller omits aPosGained, PositionsGained becomes int.MaxValue.
        /// </summary>
        public PositionUIUpdateMessage (string aCarID, 
                                        Guid aTargetControlID, 
                                        int aPosition, 
                                        PositionType aPosType, 
                                        PositionUpdateLocationEnum aPositionUpdateLocation,
                                        int aPosGained = int.MaxValue) : 
                                            base (aCarID,
                                                  aTargetControlID,
                                                  Guid.Empty)
        {
            Position = aPosition;
            PosType = aPosType;
            PositionUpdateLocation = aPositionUpdateLocation;
            PositionsGained = aPosGained;
        }

        public override IUIUpdateMessage Clone ()
        {
            // The copy gets Guid.Empty as sender, which matches every instance built by the full
            // constructor.
            return new PositionUIUpdateMessage (myItemID, 
                                          myTargetControlID, 
                                          Position, 
                                          PosType,
                                          PositionUpdateLocation,
                                          PositionsGained);
        }
    }
