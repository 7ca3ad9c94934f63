/*
 * Carries the full record of one completed lap for a car to a target control. The record covers
 * timing, driver, track status, stint placement, positions, pass counts, and flags such as in-lap,
 * out-lap, joker and track limits. Four constructors fill different subsets and leave the rest at
 * their defaults; each calls the one-argument base and then writes myTargetControlID directly.
 * Json.NET writes seven of the values under two- or three-letter keys and the rest under their
 * property names. Clone passes every property declared here to the longest constructor, so a copy
 * holds the same values whichever constructor built the original.
 */
using BrivoVik.Core.Definitions.Enums;
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class LapUIUpdateMessage : BaseUIUpdateMessage
    {
        #region Constructors
        /// <summary>
        /// Json.NET builds instances through this public parameterless constructor and then fills
        /// the properties by key.
        /// </summary>
        public LapUIUpdateMessage() : base("")
        {
        }
        
        /// <summary>
        /// Sets the lap, stint, flags, power mode, time of day and positions. It does not set
        /// LapBestType, the pass counts, LineCrossingOrder, MovingAverageForCalculation,
        /// DrivingTimeforCurrentDriverAtEndOfLap or IsTimeOfDayLocal, so these keep their defaults:
        /// zero, false, or the enum's zero value.
        /// </summary>
        public LapUIUpdateMessage(string anID,Guid aTargetControlID,Guid aLapID,Guid aStintID,int aLapNumber,double aLaptime, string aDriverName,eTrackStatus aTrackStatus,double anElapsedTime,bool anIsInLap,bool anIsOutLap, int aStintNumber, int aStintLapNumber,bool anEnabledForCalculations, int powerMode, bool anIsJokerLap, bool anIsTrackLimits, double timeOfDay, int aPosition, int aPositionInClass) : base(anID)
        {
            myLapNumber = aLapNumber;
            myLaptime = aLaptime;
            myDriverName = aDriverName;
            myTrackStatus = aTrackStatus;
            myTargetControlID = aTargetControlID;
            ElapsedTime = anElapsedTime;
            LapID = aLapID;
            IsInLap = anIsInLap;
            IsOutLap = anIsOutLap;
            StintID = aStintID;
            StintNumber = aStintNumber;
            StintLapNumber = aStintLapNumber;
            EnabledForCalculations = anEnabledForCalculations;
            PowerMode = powerMode;
            IsJokerLap = anIsJokerLap;
            IsTrackLimits = anIsTrackLimits;
            TimeOfDay = timeOfDay;
            Position = aPosition;
            PositionInClass = aPositionInClass;
        }

        /// <summary>
        /// Same as the constructor above but without anIsTrackLimits, so IsTrackLimits stays false.
        /// The two parameter lists differ by one bool in the middle. An argument list with one bool
        /// too many or too few therefore binds to the other overload without error, and every later
        /// bool shifts by one place.
        /// </summary>
        public LapUIUpdateMessage(string anID, Guid aTargetControlID, Guid aLapID, Guid aStintID, int aLapNumber, double aLaptime, string aDriverName, eTrackStatus aTrackStatus, double anElapsedTime, bool anIsInLap, bool anIsOutLap, int aStintNumber, int aStintLapNumber, bool anEnabledForCalculations, int powerMode, bool anIsJokerLap, double timeOfDay, int aPosition, int aPositionInClass) : base(anID)
        {
            myLapNumber = aLapNumber;
            myLaptime = aLaptime;
            myDriverName = aDriverName;
            myTrackStatus = aTrackStatus;
            myTargetControlID = aTargetControlID;
            ElapsedTime = anElapsedTime;
            LapID = aLapID;
            IsInLap = anIsInLap;
            IsOutLap = anIsOutLap;
            StintID = aStintID;
            StintNumber = aStintNumber;
            StintLapNumber = aStintLapNumber;
            EnabledForCalculations = anEnabledForCalculations;
            PowerMode = powerMode;
            IsJokerLap = anIsJokerLap;
            TimeOfDay = timeOfDay;
            Position = aPosition;
            PositionInClass = aPositionInClass;
        }
        
        /// <summary>
        /// Fills the lap-analysis values: best type, pass counts, line crossing order, moving
        /// average and driver time. It leaves PowerMode and TimeOfDay at 0 and IsJokerLap and
        /// IsTimeOfDayLocal false. Here anIsTrackLimits comes before anEnabledForCalculations, the
        /// reverse of their order in the constructor below.
        /// </summary>
        public LapUIUpdateMessage(string anID, Guid aTargetControlID, Guid aLapID, Guid aStintID, int aLapNumber, double aLaptime, string aDriverName, eTrackStatus aTrackStatus, double anElapsedTime, eBestType aBestLapType, int aNumberOfCarsPassed, int aNumberOfCarsPassedBy, int aLineCrossingOrder, double aMovingAverageForCalculation, int aPosition, int aPositionInClass, double aDrivingTimeForCurrentDriver, int aStintNumber, int aStintLapNumber, bool anIsInLap, bool anIsOutLap,bool anIsTrackLimits,bool anEnabledForCalculations) : base(anID)
        {
            myLapNumber = aLapNumber;
            myLaptime = aLaptime;
            myDriverName = aDriverName;
            myTrackStatus = aTrackStatus;
            myTargetControlID = aTargetControlID;
            ElapsedTime = anElapsedTime;
            LapBestType = aBestLapType;
            NumberOfCarsPassed = aNumberOfCarsPassed;
            NumberOfCarsPassedBy = aNumberOfCarsPassedBy;
            LineCrossingOrder = aLineCrossingOrder;
            MovingAverageForCalculation = aMovingAverageForCalculation;
            Position = aPosition;
            PositionInClass = aPositionInClass;
            DrivingTimeforCurrentDriverAtEndOfLap = aDrivingTimeForCurrentDriver;
            StintNumber = aStintNumber;
            StintLapNumber = aStintLapNumber;
            LapID = aLapID;
            IsInLap = anIsInLap;
            IsOutLap = anIsOutLap;
            IsTrackLimits = anIsTrackLimits;
            StintID = aStintID;
            EnabledForCalculations = anEnabledForCalculations;
        }
        
        /// <summary>
        /// This is the only constructor that sets every property, including IsTimeOfDayLocal, which
        /// is why Clone uses it. Its bools run anIsInLap, anIsOutLap, anEnabledForCalculations, and
        /// then, after powerMode, anIsJokerLap and anIsTrackLimits, so positional bools passed in
        /// the wrong order compile without warning.
        /// </summary>
        public LapUIUpdateMessage(string anID, Guid aTargetControlID, Guid aLapID, Guid aStintID, int aLapNumber, double aLaptime, string aDriverName, eTrackStatus aTrackStatus, double anElapsedTime, eBestType aBestLapType, int aNumberOfCarsPassed, int aNumberOfCarsPassedBy, int aLineCrossingOrder, double aMovingAverageForCalculation, int aPosition, int aPositionInClass, double aDrivingTimeForCurrentDriver, int aStintNumber, int aStintLapNumber, bool anIsInLap, bool anIsOutLap, bool anEnabledForCalculations, int powerMode, bool anIsJokerLap, bool anIsTrackLimits, double timeOfDay, bool isTimeOfDayLocal) : base(anID)
        {
            myLapNumber = aLapNumber;
            myLaptime = aLaptime;
            myDriverName = aDriverName;
            myTrackStatus = aTrackStatus;
            myTargetControlID = aTargetControlID;
            ElapsedTime = anElapsedTime;
            LapBestType = aBestLapType;
            NumberOfCarsPassed = aNumberOfCarsPassed;
            NumberOfCarsPassedBy = aNumberOfCarsPassedBy;
            LineCrossingOrder = aLineCrossingOrder;
            MovingAverageForCalculation = aMovingAverageForCalculation;
            Position = aPosition;
            PositionInClass = aPositionInClass;
            DrivingTimeforCurrentDriverAtEndOfLap = aDrivingTimeForCurrentDriver;
            StintNumber = aStintNumber;
            StintLapNumber = aStintLapNumber;
            LapID = aLapID;
            IsInLap = anIsInLap;
            IsOutLap = anIsOutLap;
            StintID = aStintID;
            EnabledForCalculations = anEnabledForCalculations;
            PowerMode = powerMode;
            IsJokerLap = anIsJokerLap;
            IsTrackLimits = anIsTrackLimits;
            TimeOfDay = timeOfDay;
            IsTimeOfDayLocal = isTimeOfDayLocal;
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// The backing field is protected, so derived messages can write it directly; the public
        /// setter only stores the value and does no checks.
        /// </summary>
        protected int myLapNumber;
        [JsonProperty(PropertyName = "ln")]
        public int LapNumber
        {
            get => myLapNumber;
            set
            {
                myLapNumber = value;
            }
        }

        /// <summary>
        /// The value is stored exactly as given, with no unit conversion or rounding.
        /// </summary>
        protected double myLaptime;
        [JsonProperty(PropertyName = "lt")]
        public double Laptime
        {
            get => myLaptime;
            set { 
                myLaptime = value;
            }
        }

        protected string myDriverName;
        [JsonProperty(PropertyName = "dn")]
        public string DriverName
        {
            get { return myDriverName; }
            set { 
                myDriverName = value;
            }
        }

        /// <summary>
        /// TrackStatus is given a value through myTrackStatus, which the constructors and
        /// derived types write, or through the private setter when deserializing.
        /// </summary>
        protected eTrackStatus myTrackStatus;
        [JsonProperty(PropertyName = "ts")]
        public eTrackStatus TrackStatus
        {
            get => myTrackStatus;
            private set { myTrackStatus = value; }
        }

        [JsonProperty(PropertyName = "et")]
        public double ElapsedTime { get; set; }

        [JsonProperty(PropertyName = "lbt")]
        public eBestType LapBestType { get; set; }

        /// <summary>
        /// Only the two longer constructors fill these three counts; the first two constructors
        /// leave them at 0.
        /// </summary>
        public int NumberOfCarsPassed { get; set; }
        public int NumberOfCarsPassedBy { get; set; }
        public int LineCrossingOrder { get; set; }

        [JsonProperty(PropertyName = "ma")]
        public double MovingAverageForCalculation { get; set; }
        /// <summary>
        /// Every constructor except the parameterless one sets Position and PositionInClass.
        /// </summary>
        public int Position { get; set; }
        public int PositionInClass { get; set; }
        public double DrivingTimeforCurrentDriverAtEndOfLap { get; set; }
        public int StintNumber { get; set; }
        public Guid StintID { get; set; }
        public int StintLapNumber { get; set; }
        public Guid LapID { get; set; }
        public bool IsInLap { get; set; }
        public bool IsOutLap { get; set; }
        public bool EnabledForCalculations { get; set; }
        public int PowerMode { get; set; }
        public bool IsJokerLap { get; set; }
        public bool IsTrackLimits { get; set; }
        public double TimeOfDay { get; set; }
        public bool IsTimeOfDayLocal { get; set; }

        #endregion
        /// <summary>
        /// Reads the protected fields directly rather than the properties; both give the same
        /// values, because each getter returns its field unchanged.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new LapUIUpdateMessage(myItemID, myTargetControlID, LapID, StintID, myLapNumber, myLaptime, myDriverName, myTrackStatus, ElapsedTime, LapBestType, NumberOfCarsPassed, NumberOfCarsPassedBy, LineCrossingOrder, MovingAverageForCalculation, Position, PositionInClass, DrivingTimeforCurrentDriverAtEndOfLap, StintNumber, StintLapNumber, IsInLap, IsOutLap,EnabledForCalculations, PowerMode, IsJokerLap, IsTrackLimits, TimeOfDay, IsTimeOfDayLocal);
        }
    }
}
