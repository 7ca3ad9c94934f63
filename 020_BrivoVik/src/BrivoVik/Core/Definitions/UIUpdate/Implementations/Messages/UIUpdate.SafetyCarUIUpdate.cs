    /*
     * Defines a UI update message describing a safety car: whether it is deployed, its current
     * sector with entry time and expected time to complete it, its rolling and average lap times,
     * and a flag for Le Mans handling. The safety car ID doubles as the item ID passed to the
     * single-argument base constructor, so no target control or sender is set here. Clone rebuilds
     * the message from the SafetyCarID property and the seven other values.
     */
    using Newtonsoft.Json;

    using BrivoVik.Core.Definitions.Enums; 
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    public class SafetyCarUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// This is the value Clone passes as item ID, so changing it after construction changes the
        /// item ID of any copy but not of this instance.
        /// </summary>
        public string SafetyCarID { get; set; }
        
        public bool SafetyCarDeployed { get; set; }
        
        public int CurrentSectorIndex { get; set; }
        
        /// <summary>
        /// No property here has a JsonProperty attribute, so each is serialized under its full
        /// name.
        /// </summary>
        public double CurrentSectorEntryTime { get; set; }
        
        public double CurrentSectorExpectedTimeToComplete { get; set; }
        
        public double RollingLapTimeCompleted { get; set; }
        
        public double AverageLapTime { get; set; }

        public bool IsLeMans { get; set; }

        /// <summary>
        /// The item ID is an empty string and SafetyCarID stays null until set.
        /// </summary>
        public SafetyCarUIUpdateMessage () : base ("") { /*for serialization*/ }

        public SafetyCarUIUpdateMessage (string aSafetyCarID, 
                                         bool aSafetyCarDeployed,
                                         int aCurrentSectorIndex, 
                                         double aCurrentSectorEntryTime,
                                         double aCurrentSectorExpectedTimeToComplete,
                                         double aRollingLapTimeCompleted, 
                                         double anAverageLapTime,
                                         bool aIsLeMans) : base (aSafetyCarID)
        {
            SafetyCarID  = aSafetyCarID;
            SafetyCarDeployed = aSafetyCarDeployed;
            CurrentSectorIndex = aCurrentSectorIndex;
            CurrentSectorEntryTime = aCurrentSectorEntryTime;
            CurrentSectorExpectedTimeToComplete = aCurrentSectorExpectedTimeToComplete;
            RollingLapTimeCompleted = aRollingLapTimeCompleted;
            AverageLapTime = anAverageLapTime;
            IsLeMans = aIsLeMans;
        }

        public override IUIUpdateMessage Clone ()
        {
            // Only values held on this class are copied; any target control set on the base after
            // construction is not carried over.
            return new SafetyCarUIUpdateMessage (SafetyCarID, 
                                          SafetyCarDeployed, 
                                          CurrentSectorIndex, 
                                          CurrentSectorEntryTime,
                                          CurrentSectorExpectedTimeToComplete,
                                          RollingLapTimeCompleted, 
                                          AverageLapTime,
                                          IsLeMans);
        }
    }
