/*
 * Broadcasts track map and pit time settings to all items. They cover which car and second car the
 * map follows and whether following is on, and whether time-lost cars are shown, with the time
 * lost for fuel only and for fuel plus tyres. They also carry the refuel-compensated pit time
 * settings. One constructor sets a target control, the other leaves that to the one-argument base
 * constructor, and neither sets a sender. Clone always uses the constructor with a target control,
 * passing this message's target.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TrackMapOptionsUIUpdateMessage : BaseUIUpdateMessage
    {
        public bool CarFollowingOnTrackMapEnabled { get; set; }
        public string CarToFollowOnTrackMap { get; set; }
        public string SecondaryCarToFollowOnTrackMap { get; set; }
        public bool TimeLostCarsEnabled { get; set; }
        public double TimeLostFuelOnly { get; set; }
        public double TimeLostFuelAndTyres { get; set; }
        public bool RefuelCompensatedPitTimesEnabled { get; set; }
        public double SecondsToAddPerLapOfFuelUsed { get; set; }
        public double TimeForTyreAndDriverChange { get; set; }
        /// <summary>
        /// Not a constructor parameter. Both constructors set it from TimeLostFuelOnly, and Clone
        /// does not pass it, so a clone's value again equals its TimeLostFuelOnly.
        /// </summary>
        public double TimeForDriveThrough { get; set; }
        
        public TrackMapOptionsUIUpdateMessage() : base("")
        {
        }

        /// <summary>
        /// Arguments run: car to follow, second car, following flag, time-lost flag, two doubles, a
        /// bool, then two doubles. Doubles next to each other can be swapped without a compile
        /// error.
        /// </summary>
        public TrackMapOptionsUIUpdateMessage(string aCarToFollowOnTrackMap, string secondaryCarToFollowOnTrackMap, bool aCarFollowingEnabled, bool aTimeLostCarsEnabled,
            double aTimeLostForFuelOnly, double aTimeLostForFuelAndTyres, bool aRefuelCompensatedPitTimesEnabled,
            double aSecondsToAddPerLapOfFuelUsed, double aTimeForTyreAndDriverChange) : base("All")
        {
            this.CarFollowingOnTrackMapEnabled = aCarFollowingEnabled;
            this.CarToFollowOnTrackMap = aCarToFollowOnTrackMap;
            this.SecondaryCarToFollowOnTrackMap = secondaryCarToFollowOnTrackMap;
            this.TimeLostCarsEnabled = aTimeLostCarsEnabled;
            this.TimeLostFuelOnly = aTimeLostForFuelOnly;
            this.TimeLostFuelAndTyres = aTimeLostForFuelAndTyres;
            this.RefuelCompensatedPitTimesEnabled = aRefuelCompensatedPitTimesEnabled;
            this.SecondsToAddPerLapOfFuelUsed = aSecondsToAddPerLapOfFuelUsed;
            this.TimeForTyreAndDriverChange = aTimeForTyreAndDriverChange;
            // Must run after TimeLostFuelOnly is assigned; placed earlier, it would copy zero.
            this.TimeForDriveThrough = TimeLostFuelOnly;
        }

        /// <summary>
        /// Same assignments as the constructor above, plus a target control; Clone goes through
        /// this one.
        /// </summary>
        public TrackMapOptionsUIUpdateMessage(Guid aTargetControlID, string aCarToFollowOnTrackMap, string secondaryCarToFollowOnTrackMap, bool aCarFollowingEnabled, bool aTimeLostCarsEnabled,
            double aTimeLostForFuelOnly, double aTimeLostForFuelAndTyres, bool aRefuelCompensatedPitTimesEnabled,
            double aSecondsToAddPerLapOfFuelUsed, double aTimeForTyreAndDriverChange) : base("All", aTargetControlID, Guid.Empty)
        {
            this.CarFollowingOnTrackMapEnabled = aCarFollowingEnabled;
            this.CarToFollowOnTrackMap = aCarToFollowOnTrackMap;
            this.SecondaryCarToFollowOnTrackMap = secondaryCarToFollowOnTrackMap;
            this.TimeLostCarsEnabled = aTimeLostCarsEnabled;
            this.TimeLostFuelOnly = aTimeLostForFuelOnly;
            this.TimeLostFuelAndTyres = aTimeLostForFuelAndTyres;
            this.RefuelCompensatedPitTimesEnabled = aRefuelCompensatedPitTimesEnabled;
            this.SecondsToAddPerLapOfFuelUsed = aSecondsToAddPerLapOfFuelUsed;
            this.TimeForTyreAndDriverChange = aTimeForTyreAndDriverChange;
            // Same rule as in the first constructor: TimeLostFuelOnly must already hold its new
            // value.
            this.TimeForDriveThrough = TimeLostFuelOnly;
        }
        
        public override IUIUpdateMessage Clone()
        {
            return new TrackMapOptionsUIUpdateMessage(myTargetControlID, CarToFollowOnTrackMap, SecondaryCarToFollowOnTrackMap,
                CarFollowingOnTrackMapEnabled, TimeLostCarsEnabled, TimeLostFuelOnly, TimeLostFuelAndTyres,
                RefuelCompensatedPitTimesEnabled, SecondsToAddPerLapOfFuelUsed, TimeForTyreAndDriverChange);
        }
    }
}
