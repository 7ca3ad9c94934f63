/*
 * Describes a pit stop of a car for a target control, from pit-in up to the finished stop with out
 * time, drivers and time in pits. Most values sit in protected fields behind getter-only
 * properties, so outside code can only read them while derived messages can still write them.
 * MessageType, StintLapNumberOfPitIn, TotalTimeInPits and PitOutLapNumber have public setters. The
 * short constructor fills only the pit-in side, while Clone always uses the long one and passes
 * all fifteen values, so a copy carries every field.
 */
using BrivoVik.Core.Definitions.Enums;
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class PitstopUIUpdateMessage : BaseUIUpdateMessage
    {
        #region Constructors
        /// <summary>
        /// PitInTimeOfDay and PitOutTimeOfDay can only be set in a constructor, so an instance made
        /// here keeps both at 0.
        /// </summary>
        public PitstopUIUpdateMessage() : base("")
        {
        }
        //For showing that car has pitted
        public PitstopUIUpdateMessage(string anID, Guid aTargetControlID, int aPitStopIndex,int aLapNumber, double aPitInSessionTime, double pitInTimeOfDay, PitStopMessageType aMessageType, int aStintLapNumberOfPitIn, string anInDriverName, eTrackStatus trackStatus) : base (anID,aTargetControlID,Guid.Empty)
        {
            // Only the pit-in values below are set. StopTime, PitOutSessionTime, PitOutTimeOfDay,
            // TotalTimeInPits and PitOutLapNumber stay at 0, OutDriverName stays null, and
            // IsFuelOnly stays false.
            myPitStopIndex = aPitStopIndex;
            myLapNumber = aLapNumber;
            myPitInSessionTime = aPitInSessionTime;
            PitInTimeOfDay = pitInTimeOfDay;
            MessageType = aMessageType;
            StintLapNumberOfPitIn = aStintLapNumberOfPitIn;
            myInDriverName = anInDriverName;
            myTrackStatus = trackStatus;
        }
        //for updating an individual message after a pitstop has been updated
        public PitstopUIUpdateMessage(string anID, Guid aTargetControlID, int aPitStopIndex, int aLapNumber, double aStopTime, double aPitInSessionTime, double pitInTimeOfDay, double aPitOutSessionTime, double pitOutTimeOfDay, string anInDriverName, string anOutDriverName, eTrackStatus aTrackStatus, PitStopMessageType aMessageType,bool aIsFuelOnly, double aTotalTimeInPits, int aPitOutLap, int aStintLapNumberOfPitIn) : base(anID, aTargetControlID,Guid.Empty)
        {
            // The in and out driver names are adjacent strings, and the two session times sit
            // among several doubles, so swapped positional arguments compile without error.
            // aPitOutLap is stored as PitOutLapNumber.
            myPitStopIndex = aPitStopIndex;
            myLapNumber = aLapNumber;
            myStopTime = aStopTime;
            myPitInSessionTime = aPitInSessionTime;
            PitInTimeOfDay = pitInTimeOfDay;
            myPitOutSessionTime = aPitOutSessionTime;
            PitOutTimeOfDay = pitOutTimeOfDay;
            myInDriverName = anInDriverName;
            myOutDriverName = anOutDriverName;
            myTrackStatus = aTrackStatus;
            MessageType = aMessageType;
            myIsFuelOnly = aIsFuelOnly;
            TotalTimeInPits = aTotalTimeInPits;
            PitOutLapNumber = aPitOutLap;
            StintLapNumberOfPitIn = aStintLapNumberOfPitIn;
        }
        #endregion

        #region Public Properties

        public PitStopMessageType MessageType { get; set; }

        public int StintLapNumberOfPitIn { get; set; }

        protected int myPitStopIndex;
        public int PitStopIndex
        {
            get { return myPitStopIndex; }
        }

        protected int myLapNumber;
        public int LapNumber
        {
            get { return myLapNumber; }
        }

        protected double myStopTime;
        public double StopTime
        {
            get { return myStopTime; }
        }

        protected double myPitInSessionTime;
        public double PitInSessionTime
        {
            get { return myPitInSessionTime; }
        }

        public double PitInTimeOfDay { get; }

        protected double myPitOutSessionTime;
        public double PitOutSessionTime
        {
            get { return myPitOutSessionTime; }
        }

        public double PitOutTimeOfDay { get; }

        protected string myInDriverName;
        public string InDriverName
        {
            get { return myInDriverName; }
        }

        protected string myOutDriverName;
        public string OutDriverName
        {
            get { return myOutDriverName; }
        }
        
        protected eTrackStatus myTrackStatus;

        public eTrackStatus TrackStatus
        {
            get { return myTrackStatus; }
        }

        protected bool myIsFuelOnly;

        public bool IsFuelOnly
        {
            get { return myIsFuelOnly; }
        }

        public double TotalTimeInPits { get; set; }

        #endregion

        public int PitOutLapNumber
        {
            get; set;
        }
        /// <summary>
        /// Passes the fields straight into the long constructor. The argument order must match its
        /// parameter list exactly, because many neighbouring parameters share a type.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new PitstopUIUpdateMessage(myItemID, myTargetControlID, myPitStopIndex, myLapNumber, myStopTime, myPitInSessionTime, PitInTimeOfDay, myPitOutSessionTime, PitOutTimeOfDay, myInDriverName, myOutDriverName, myTrackStatus, MessageType,myIsFuelOnly, TotalTimeInPits,PitOutLapNumber,StintLapNumberOfPitIn);
        }

        /// <summary>
        /// The message kinds are positional enum values, so inserting a member before the end
        /// renumbers every later member and changes any value that is stored or serialized as a
        /// number.
        /// </summary>
        public enum PitStopMessageType { NewStop, UpdateOutDriver, UpdateFuelOnly, PitIn,
        FinalPitDetails,
        PitOut,
        EnteredPit,
        PitStop,
        PitEntry,
        PitLaneActivated,
        PitOutOfTheRace,
        Started,
        InfoUpdate,
        PitOutUpdate,
        OutDriverUpdate,
        ConfirmedPitStopMessage,
        PitInStatusUpdate,
        PitStopOverview,
        In_And_Out,
        Out,
        TyreOnly,
        FuelAndTyre,
        Enter,
        InPit,
        Stopped,
        DriverChange,
        StillGarage,
        Update,
        FuelOnlyUpdate,
        Added,
    };
    }
}
