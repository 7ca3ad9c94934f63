/*
 * Carries one stint's summary to a target control: its number, driver, lap span, times, lap-time
 * statistics and optional energy values, tagged with a message kind from a nested enum. The full
 * constructor fills every value and passes Guid.Empty as the sender. Clone rebuilds the message
 * through that constructor from the current values, so a clone always has an empty sender. A few
 * properties are serialized under short JSON names set by attributes, and the rest keep their own
 * names.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class StintUIUpdateMessage: BaseUIUpdateMessage 
    {
        /// <summary>
        /// Kind of stint event the message reports, serialized under "st". Without a string-enum
        /// converter, Json.NET writes each member's number, so inserting or reordering members
        /// changes what existing readers receive.
        /// </summary>
        public enum StintMessageTypeEnum
        {
            CurrentStint,
            EndOfStint,
            InPitlane,
            Stint_Last_Lap_Flag,
            Finish,
            Pits,
            OnTrack,
            StintEnded,
            CompleteStint,
            StartedNewStint,
            Insert,
            StintDataUpdate,
        }

        [JsonProperty(PropertyName="sn")]
        public int StintNumber { get; set; }

        /// <summary>
        /// A public field, not a property, and it has no JSON name attribute. Json.NET still
        /// serializes public fields by default, under the name StintID.
        /// </summary>
        public Guid StintID;


        [JsonProperty(PropertyName="sd")]
        public string DriverID { get; set; }

        public int StartingLap { get; set; }

        [JsonProperty(PropertyName="nol")]
        public int TotalNumberOfLaps { get; set; }

        public int NumberOfGreenLaps { get; set; }

        public double AverageLaptime { get; set; }

        public double SanitizedAverageLaptime { get; set; }
        
        public double LaptimeDegradation { get; set; }
        
        [JsonProperty(PropertyName="st")]
        public StintMessageTypeEnum StintMessageType { get; set; }

        public double StintTheoreticalBestLapTime { get; set; }
        
        public double StartTime { get; set; }
        public int EndLap { get; set; }
        public double EndTime { get; set; }

        [JsonProperty(PropertyName="dt")]
        public double DrivingTime { get; set; }
        
        public double StintTimeInCar { get; set; }
        public double BestLapTime { get; set; }
        /// <summary>
        /// The five energy values are nullable and default to null when the constructor's optional
        /// arguments are left out, so a message built without energy data carries nulls rather than
        /// zeros.
        /// </summary>
        public double? EnergyConsumedInStint { get; set; }
        public double? EnergyAtStintStart { get; set; }
        public double? EnergyAveragePerLap { get; set; }
        
        public double? EnergyAveragePerGreenLap { get; set; }
        public double? EnergyAveragePerYellowLap { get; set; }

        /// <summary>
        /// Leaves an empty item id and every value at its default for later assignment, for example
        /// by Json.NET, which can use a public parameterless constructor.
        /// </summary>
        public StintUIUpdateMessage() : base("")
        {
        }
        
        /// <summary>
        /// Arguments are positional and many share a type, with several ints and doubles in a row,
        /// so a caller that swaps two of them still compiles. The driver id comes after the
        /// lap-time degradation, not beside the stint number.
        /// </summary>
        public StintUIUpdateMessage(string anID, Guid aTargetControlID, Guid aStintID, int aStintNumber,
            int aStartingLap, int aTotalNumberOfLaps, int aNumberOfGreenLaps, double anAverageLaptime,
            double aSanitizedAverageLaptime, double aLaptimeDegradation, string aDriverID,
            StintMessageTypeEnum aStintMessageType, double aStartTime, int anEndLap, double anEndTime, double aDrivingTime,
            double aStintTimeInCar, double aStintTheoreticalBestLapTime, double aBestLapTime, double? energyConsumedInStint = null,
            double? energyAtStintStart = null, double? energyAveragePerLap = null, double? energyAveragePerGreenLap = null, double? energyAveragePerYellowLap = null) : base(
            anID, aTargetControlID, Guid.Empty)
        {
            this.StintID = aStintID;
            this.StintNumber = aStintNumber;
            this.DriverID = aDriverID;
            this.StartingLap = aStartingLap;
            this.TotalNumberOfLaps = aTotalNumberOfLaps;
            this.NumberOfGreenLaps = aNumberOfGreenLaps;
            this.AverageLaptime = anAverageLaptime;
            this.SanitizedAverageLaptime = aSanitizedAverageLaptime;
            this.LaptimeDegradation = aLaptimeDegradation;
            this.StintMessageType = aStintMessageType;
            this.StartTime = aStartTime;
            this.EndLap = anEndLap;
            this.EndTime = anEndTime;
            this.DrivingTime = aDrivingTime;
            this.StintTimeInCar = aStintTimeInCar;
            this.StintTheoreticalBestLapTime = aStintTheoreticalBestLapTime;
            this.BestLapTime = aBestLapTime;
            this.EnergyConsumedInStint = energyConsumedInStint;
            this.EnergyAtStintStart = energyAtStintStart;
            this.EnergyAveragePerLap = energyAveragePerLap;
            this.EnergyAveragePerGreenLap = energyAveragePerGreenLap;
            this.EnergyAveragePerYellowLap = energyAveragePerYellowLap;
        }

        /// <summary>
        /// Passes values in the same order as the constructor signature. A new property must be
        /// added to both places, or clones silently lose it.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new StintUIUpdateMessage(this.myItemID, this.myTargetControlID, this.StintID, this.StintNumber, this.StartingLap,
                this.TotalNumberOfLaps, this.NumberOfGreenLaps, this.AverageLaptime, this.SanitizedAverageLaptime,
                this.LaptimeDegradation, this.DriverID, this.StintMessageType, this.StartTime, this.EndLap, this.EndTime, this.DrivingTime,
                this.StintTimeInCar, this.StintTheoreticalBestLapTime, this.BestLapTime, this.EnergyConsumedInStint, this.EnergyAtStintStart,
                this.EnergyAveragePerLap, this.EnergyAveragePerGreenLap, this.EnergyAveragePerYellowLap);
        }
    }
}
