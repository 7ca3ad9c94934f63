    /*
     * Defines the UI update message sent when a car crosses a speed trap, carrying lap and stint
     * identity, trap speed, index and name, driver, track status, crossing time, sector mode and
     * best-sector type. Most values sit in protected fields behind getter-only properties, so
     * outside a subclass they are set only by the one full constructor. LapID, BestSectorType and
     * the stint numbers have public setters. Clone passes every value back into that constructor
     * with Guid.Empty as sender.
     */
    using System;
    using Newtonsoft.Json;

    using BrivoVik.Core.Definitions.Enums;
    using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

    namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

    public class SpeedTrapUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// These fields are written only by the constructor or a subclass; all other code reads
        /// them through the getter properties below.
        /// </summary>
        protected int myLapNumber;
        protected double myTrapSpeed;
        protected int myTrapIndex;
        protected string myTrapName;
        protected string myDriverName;
        protected eTrackStatus myTrackStatus;
        protected double myTrapCrossingTime;
        protected Guid myStintID;
        /// <summary>
        /// Starts at eSectorTypes.SpeedTrapLast, which the parameterless constructor keeps and the
        /// full constructor overwrites.
        /// </summary>
        protected eSectorTypes mySectorMode = eSectorTypes.SpeedTrapLast;

        public int LapNumber
        {
            get
            {
                return myLapNumber;
            }
        }

        /// <summary>
        /// Unlike the getter-only values, LapID has a public setter and can be changed after
        /// construction; Clone copies its current value.
        /// </summary>
        public Guid LapID
        {
            get;
            set;
        }

        public double TrapSpeed
        {
            get             {
                return myTrapSpeed;
            }
        }

        public int TrapIndex
        { 
            get
            {
                return myTrapIndex;
            }
        }

        public string TrapName
        {
            get
            {
                return myTrapName;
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

        public double TrapCrossingTime 
        {
            get
            {
                return myTrapCrossingTime;
            }
        }

        public eSectorTypes SectorMode
        { 
            get
            {
                return mySectorMode;
            }
        }

        /// <summary>
        /// No property here has a JsonProperty attribute, so each is serialized under its full
        /// name.
        /// </summary>
        public eBestType BestSectorType {get; set;}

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

        /// <summary>
        /// Reads myStintID, which defaults to Guid.Empty when the parameterless constructor is
        /// used.
        /// </summary>
        public Guid StintID
        {
            get
            {
                return myStintID;
            }
        }

        /// <summary>
        /// The item ID is an empty string, the stint ID is Guid.Empty and SectorMode is
        /// SpeedTrapLast.
        /// </summary>
        public SpeedTrapUIUpdateMessage () : base ("") { /*for serialization*/ }

        /// <summary>
        /// Here aLapNumber comes before lapId, the reverse of the sector message's constructor; the
        /// types differ, so a swap does not compile.
        /// </summary>
        public SpeedTrapUIUpdateMessage (string anID, 
                                         Guid aTargetControlID, 
                                         int aLapNumber,
                                         Guid lapId,
                                         double aTrapSpeed, 
                                         int aTrapIndex,
                                         string aTrapName,
                                         string aDriverName,
                                         eTrackStatus aTrackStatus,
                                         double aTrapCrossingTime,
                                         eSectorTypes aSectorMode,
                                         eBestType aBestSectorType,
                                         int aStintNumber,
                                         int aStintLapNumber,
                                         Guid aStintID) : base (anID, 
                                                                aTargetControlID, 
                                                                Guid.Empty)
        {
            LapID = lapId;
            myLapNumber = aLapNumber;
            myTrapSpeed = aTrapSpeed;
            myTrapIndex = aTrapIndex;
            myDriverName = aDriverName;
            myTrackStatus = aTrackStatus;
            myTrapName = aTrapName;
            myTrapCrossingTime = aTrapCrossingTime;
            mySectorMode = aSectorMode;
            BestSectorType = aBestSectorType;
            StintNumber = aStintNumber;
            StintLapNumber = aStintLapNumber;
            myStintID = aStintID;
        }

        public override IUIUpdateMessage Clone ()
        {
            // The argument list must keep the constructor's order; it passes the current field and
            // property values, so a LapID or BestSectorType changed after construction is carried
            // over.
            return new SpeedTrapUIUpdateMessage (myItemID, myTargetControlID, 
                                             myLapNumber, LapID, myTrapSpeed, myTrapIndex, 
                                             myTrapName, myDriverName, myTrackStatus, 
                                             myTrapCrossingTime, mySectorMode, BestSectorType,
                                             StintNumber, StintLapNumber, myStintID);
        }
    }
