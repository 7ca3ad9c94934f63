/*
 * Carries an in-lap or out-lap event for one car to a target control, with the lap type, the pit
 * stop index and the lap time, and in the longer form also the stint lap number and the overall
 * lap number. An instance is filled either through a constructor or through the parameterless one
 * and the setters. Clone rebuilds a copy through the seven-argument constructor.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class InOutLapUIUpdateMessage : BaseUIUpdateMessage
    {
        public InOutLapUIUpdateMessage() : base("")
        {

        }

        /// <summary>
        /// Leaves StintLapNumber at its initializer value of -1 and LapNumber at 0.
        /// </summary>
        public InOutLapUIUpdateMessage(string aCarID, Guid aTargetControlID, eInOutLapType anInOutLapType, int aPitStopIndex, double aLapTime) : base(aCarID,aTargetControlID,Guid.Empty)
        {
            InOutLapType = anInOutLapType;
            PitStopIndex = aPitStopIndex;
            LapTime = aLapTime;
        }

        public InOutLapUIUpdateMessage(string aCarID, Guid aTargetControlID, eInOutLapType anInOutLapType, int aPitStopIndex, double aLapTime, int aStintLapNumber, int lapNumber) : base(aCarID, aTargetControlID, Guid.Empty)
        {
            InOutLapType = anInOutLapType;
            PitStopIndex = aPitStopIndex;
            LapTime = aLapTime;
            StintLapNumber = aStintLapNumber;
            LapNumber = lapNumber;
        }
        public eInOutLapType InOutLapType { get; set; }
        public int PitStopIndex { get; set; }
        public override IUIUpdateMessage Clone()
        {
            return new InOutLapUIUpdateMessage(myItemID, myTargetControlID, InOutLapType, PitStopIndex, LapTime, StintLapNumber, LapNumber);
        }
        public int StintLapNumber { get; set; } = -1;
        public int LapNumber { get; set; }
        public double LapTime { get; set; }
    }
}
