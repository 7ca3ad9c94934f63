    /*
     * Defines the UI update message sent when a car completes a sector, carrying lap and stint
     * identity, sector time and exit times, track status, the next sector's details, projected lap
     * figures and safety-car wave-by data. Core values sit in protected fields exposed by
     * getter-only properties, so outside a subclass they can be set only through a constructor.
     * Three constructors of 15, 18 and 31 arguments fill progressively more of the message. Clone
     * always uses the 31-argument constructor, so a copy carries every value, including those the
     * shorter constructors leave at their defaults. Every constructor passes Guid.Empty to the
     * base as sender.
     */
    using System;
    using Newtonsoft.Json;

    using BrivoVik.Core.Definitions.Enums;
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    public class SectorUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// These fields have no public setter path; a subclass may write them, but all other code
        /// reads them only through the matching getter properties.
        /// </summary>
        protected int myLapNumber;
        protected double mySectorTime;
        protected int mySectorIndex;
        protected string mySectorName;
        protected string myDriverName;
        protected eTrackStatus myTrackStatus;
        protected double mySectorExitTime;
        protected double myCurrentRollingLapTime;

        /// <summary>
        /// This property has no setter and no JsonProperty attribute, so it is serialized as
        /// LapNumber and can change only through the field.
        /// </summary>
        public int LapNumber
        {
            get             {
                return myLapNumber;
            }
        }

        /// <summary>
        /// Serialized as "st"; SectorIndex, SectorExitTime and SectorMode likewise use "si", "et"
        /// and "sm".
        /// </summary>
        [JsonProperty(PropertyName="st")]
        public double SectorTime 
        {
            get             {
                return mySectorTime;
            }
        }

        /// <summary>
        /// Starts at Double.MaxValue and is set only by the 31-argument constructor, so messages
        /// from the two shorter constructors keep Double.MaxValue, and Clone passes that value on
        /// unchanged.
        /// </summary>
        public double ProjectedLapFinishTime
        {
            get;
            set;
        } = Double.MaxValue;

        /// <summary>
        /// Set only by the 18- and 31-argument constructors; the 15-argument constructor leaves it
        /// at 0.
        /// </summary>
        public double CurrentRollingLapTime
        {
            get
            {
                return myCurrentRollingLapTime;
            }
        }
        
        [JsonProperty(PropertyName="si")]
        public int SectorIndex 
        { 
            get
            {
                return mySectorIndex;
            }
        }

        public string SectorName
        {
            get
            {
                return mySectorName;
            }
        }

        public string DriverName
        {
            get
            {
                return myDriverName;
            }
        }

        public eTrackStatus TrackStatus
        {
            get
            {
                return myTrackStatus;
            }
        }

        [JsonProperty(PropertyName="et")]
        public double SectorExitTime 
        { 
            get
            {
                return mySectorExitTime;
            }
        }

        /// <summary>
        /// A getter-only auto property, so it can be assigned only inside a constructor; each of
        /// the three constructors sets it.
        /// </summary>
        public double SectorExitTimeOfDay { get;  }

        /// <summary>
        /// Reads mySectorMode, which is declared further down and initialized to
        /// eSectorTypes.LastSector, so the parameterless constructor leaves this value at
        /// LastSector.
        /// </summary>
        [JsonProperty(PropertyName="sm")]
        public eSectorTypes SectorMode 
        { 
            get
            {
                return mySectorMode;
            }
        } 

        /// <summary>
        /// ProjectedLapTime, ProjectedLapTimeGap, ProjectedLapBestType and the next-sector values
        /// below are set only by the 31-argument constructor; the shorter ones leave them at their
        /// type defaults.
        /// </summary>
        [JsonProperty(PropertyName="plt")]
        public double ProjectedLapTime 
        { get ; set; }

        public eBestType ProjectedLapBestType { get; set;}

        public double ProjectedLapTimeGap 
        { get; set; }

        [JsonProperty(PropertyName="nsn")]
        public string NextSectorName 
        { get; set; }

        /// <summary>
        /// Set by the 18- and 31-argument constructors; the 15-argument constructor leaves it at
        /// the enum's default value.
        /// </summary>
        public eBestType BestSectorType 
        { get; set; }
    
        public int CrossingOrder 
        { get; set; }

        /// <summary>
        /// Serialized as "nag", with NextSectorAverageYellow as "nay"; both are doubles taken in
        /// adjacent arguments, so swapping them compiles silently.
        /// </summary>
        [JsonProperty(PropertyName="nag")]
        public double NextSectorAverageGreen
        {
            get;
            set;
        }

        [JsonProperty(PropertyName="nay")]
        public double NextSectorAverageYellow
        {
            get;
            set;
        }

        [JsonProperty(PropertyName="nsi")]
        public int NextSectorIndex { get; set;}

        /// <summary>
        /// SafetyCarCrossingOrder, IsSafetyCarWaveByAllowed, CarsToPitForWaveBy and IsInPits are
        /// set only by the 31-argument constructor.
        /// </summary>
        public int SafetyCarCrossingOrder {get; set;}

        public bool IsSafetyCarWaveByAllowed
        {
            get;
            set;
        }

        public string CarsToPitForWaveBy
        {
            get;
            set;
        }

        public int StintNumber
        {
            get;
            set;
        }

        public int StintLapNumber
        {
            get;
            set;
        }

        public bool IsInPits { get; set; }
        
        /// <summary>
        /// Set by the 18- and 31-argument constructors; the 15-argument constructor leaves it at 0.
        /// </summary>
        public int PowerMode { get; set; }

        protected eSectorTypes mySectorMode = eSectorTypes.LastSector;

        /// <summary>
        /// Starts as Guid.Empty, which the parameterless constructor keeps; each other constructor
        /// overwrites it with aStintID.
        /// </summary>
        protected Guid myStintID = Guid.Empty;

        public Guid StintID
        {
            get
            {
                return myStintID;
            }
        }

        /// <summary>
        /// Getter-only, so it can be assigned only inside a constructor; all three constructors set
        /// it from aLapId.
        /// </summary>
        public Guid LapID { get; }

        /// <summary>
        /// The item ID is an empty string and all values stay at their initializers or type
        /// defaults.
        /// </summary>
        public SectorUIUpdateMessage () : base ("") { /*for serialization*/ }

        /// <summary>
        /// Fills lap, sector, driver, track status, exit times, sector mode and stint values only.
        /// aSectorExitTime and sectorExitTimeOfDay are adjacent doubles, so passing them in the
        /// wrong order still compiles.
        /// </summary>
        public SectorUIUpdateMessage (string anID, 
                                      Guid aTargetControlID, 
                                      Guid aLapId,
                                      int aLapNumber, 
                                      double aSectorTime, 
                                      int aSectorIndex,
                                      string aSectorName,
                                      string aDriverName,
                                      eTrackStatus aTrackStatus,
                                      double aSectorExitTime,
                                      double sectorExitTimeOfDay,
                                      eSectorTypes aSectorMode,
                                      int aStintNumber,
                                      int aStintLapNumber,
                                      Guid aStintID) : base (anID, 
                                                             aTargetControlID, 
                                                             Guid.Empty)
        {
            LapID = aLapId; 
            myLapNumber = aLapNumber;
            mySectorTime = aSectorTime;
            mySectorIndex = aSectorIndex;
            myDriverName = aDriverName;
            myTrackStatus = aTrackStatus;
            mySectorName = aSectorName;
            mySectorExitTime = aSectorExitTime;
            mySectorMode = aSectorMode;

            StintNumber = aStintNumber;
            StintLapNumber = aStintLapNumber;
            myStintID = aStintID;
            SectorExitTimeOfDay = sectorExitTimeOfDay;
        }

        /// <summary>
        /// Same as the 15-argument constructor plus best sector type, power mode and current
        /// rolling lap time, taken as the last three arguments.
        /// </summary>
        public SectorUIUpdateMessage (string anID, 
                                      Guid aTargetControlID, 
                                      Guid aLapId,
                                      int aLapNumber, 
                                      double aSectorTime, 
                                      int aSectorIndex,
                                      string aSectorName,
                                      string aDriverName,
                                      eTrackStatus aTrackStatus,
                                      double aSectorExitTime,
                                      double sectorExitTimeOfDay,
                                      eSectorTypes aSectorMode,
                                      int aStintNumber,
                                      int aStintLapNumber,
                                      Guid aStintID,
                                      eBestType aBestSectorType,
                                      int powerMode,
                                      double currentRollingLapTime) : base (anID, 
                                                                            aTargetControlID, 
                                                                            Guid.Empty)
        {
            LapID = aLapId;
            myLapNumber = aLapNumber;
            mySectorTime = aSectorTime;
            mySectorIndex = aSectorIndex;
            myDriverName = aDriverName;
            myTrackStatus = aTrackStatus;
            mySectorName = aSectorName;
            mySectorExitTime = aSectorExitTime;
            mySectorMode = aSectorMode;
            StintNumber = aStintNumber;
            StintLapNumber = aStintLapNumber;
            myStintID = aStintID;
            BestSectorType = aBestSectorType;
            PowerMode = powerMode;
            myCurrentRollingLapTime = currentRollingLapTime;
            SectorExitTimeOfDay = sectorExitTimeOfDay;
        }

        /// <summary>
        /// Sets every value the class holds. A new property added to this class is dropped by Clone
        /// unless it is also added to this constructor and to the Clone call.
        /// </summary>
        public SectorUIUpdateMessage (string anID, 
                                      Guid aTargetControlID, 
                                      Guid aLapId,
                                      int aLapNumber, 
                                      double aSectorTime, 
                                      int aSectorIndex,
                                      string aSectorName,
                                      string aDriverName,
                                      eTrackStatus aTrackStatus,
                                      double aSectorExitTime,
                                      double sectorExitTimeOfDay,
                                      eSectorTypes aSectorMode,
                                      double aProjectedLapTime,
                                      double aProjectedLapTimeGap,
                                      string aNextSectorName,
                                      eBestType aBestSectorType,
                                      int aCrossingOrder,
                                      double aNextSectorAvgGreen,
                                      double aNextSectorAvgYellow,
                                      int aNextSectorIndex,
                                      int aSafetyCarCrossingOrder,
                                      bool anIsSafetyCarWaveByAllowed,
                                      string aCarsToPitForWaveBy,
                                      int aStintNumber,
                                      int aStintLapNumber,
                                      Guid aStintID,
                                      bool anIsInPits,
                                      double aProjectedLapFinishTime,
                                      eBestType aProjectedLapBestType,
                                      int powerMode,
                                      double currentRollingLapTime) : base (anID, 
                                                                            aTargetControlID, 
                                                                            Guid.Empty)
        {
            LapID = aLapId;
            myLapNumber = aLapNumber;
            mySectorTime = aSectorTime;
            mySectorIndex = aSectorIndex;
            myDriverName = aDriverName;
            myTrackStatus = aTrackStatus;
            mySectorName = aSectorName;
            mySectorExitTime = aSectorExitTime;
            mySectorMode = aSectorMode;
            ProjectedLapTime = aProjectedLapTime;
            ProjectedLapTimeGap = aProjectedLapTimeGap;
            ProjectedLapBestType = aProjectedLapBestType;
            NextSectorName = aNextSectorName;
            BestSectorType = aBestSectorType;
            CrossingOrder = aCrossingOrder;
            NextSectorAverageGreen = aNextSectorAvgGreen;
            NextSectorAverageYellow = aNextSectorAvgYellow;
            NextSectorIndex = aNextSectorIndex;
            SafetyCarCrossingOrder = aSafetyCarCrossingOrder;
            IsSafetyCarWaveByAllowed = anIsSafetyCarWaveByAllowed;
            CarsToPitForWaveBy = aCarsToPitForWaveBy;
            StintNumber = aStintNumber;
            StintLapNumber = aStintLapNumber;
            myStintID = aStintID;
            IsInPits = anIsInPits;
            ProjectedLapFinishTime = aProjectedLapFinishTime;
            PowerMode = powerMode;
            myCurrentRollingLapTime = currentRollingLapTime;
            SectorExitTimeOfDay = sectorExitTimeOfDay;
        }

        public override IUIUpdateMessage Clone ()
        {
            // The argument list must follow the 31-argument constructor's order exactly; several
            // neighbouring arguments share a type, such as the next-sector green and yellow
            // averages, so a misordering compiles and silently swaps values.
            return new SectorUIUpdateMessage (myItemID, 
                                              myTargetControlID, 
                                              LapID,
                                              myLapNumber, 
                                              mySectorTime, 
                                              mySectorIndex,
                                              mySectorName,
                                              myDriverName,
                                              myTrackStatus,
                                              mySectorExitTime,
                                              SectorExitTimeOfDay,
                                              mySectorMode,
                                              ProjectedLapTime,
                                              ProjectedLapTimeGap,
                                              NextSectorName,
                                              BestSectorType,
                                              CrossingOrder,
                                              NextSectorAverageGreen,
                                              NextSectorAverageYellow,
                                              NextSectorIndex,
                                              SafetyCarCrossingOrder,
                                              IsSafetyCarWaveByAllowed,
                                              CarsToPitForWaveBy,
                                              StintNumber,
                                              StintLapNumber,
                                              myStintID,
                                              IsInPits,
                                              ProjectedLapFinishTime,
                                              ProjectedLapBestType,
                                              PowerMode,
                                              CurrentRollingLapTime);
        }
    }
