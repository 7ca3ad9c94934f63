/*
 * Records one car crossing a timing loop: which loop, the crossing time and time of day, the stint
 * lap and lap numbers, the track status and a safety-car flag. Five of the seven values are
 * get-only and can only be given through the constructor. StintLapNumber and LapNumber have
 * setters, and because Clone passes all seven back through the constructor, changes made to those
 * two carry into the copy.
 */
using System;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class LoopCrossingUIUpdateMessage : BaseUIUpdateMessage
    {
        public LoopCrossingUIUpdateMessage() : base("")
        {
        }
        public LoopCrossingUIUpdateMessage(string id, Guid targetControlId, string loopNumber, double loopCrossingTime, double crossingTimeOfDay, int stintLapNumber, int lapNumber, eTrackStatus trackStatus, bool isSafetyCar = false) : base(id,targetControlId, Guid.Empty)
        {
            LoopNumber = loopNumber;
            LoopCrossingTime = loopCrossingTime;
            CrossingTimeOfDay = crossingTimeOfDay;
            StintLapNumber = stintLapNumber;
            LapNumber = lapNumber;
            TrackStatus = trackStatus;
            IsSafetyCar = isSafetyCar;
        }
        public int StintLapNumber { get; set; }
        public string LoopNumber { get; }
        public double LoopCrossingTime { get; }
        public double CrossingTimeOfDay { get; }
        public int LapNumber { get; set; }
        public bool IsSafetyCar { get;}
        public eTrackStatus TrackStatus { get; }
        public override IUIUpdateMessage Clone()
        {
            return new LoopCrossingUIUpdateMessage(myItemID,myTargetControlID,LoopNumber, LoopCrossingTime, CrossingTimeOfDay, StintLapNumber, LapNumber, TrackStatus, IsSafetyCar);
        }
    }
}
