/*
 * Carries a car's non-tow figures to a target control: position, best lap number and best lap
 * time. Any of the three may be null.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class BasicTowInformationUIUpdateMessage : BaseUIUpdateMessage
    {
        public int? NonTowPosition { get; set; }

        public int? NonTowBestLapNumber { get; set; }

        public double? NonTowBestLapTime { get; set; }

        /// <summary>
        /// Leaves the car ID empty and the target as Guid.Empty.
        /// </summary>
        public BasicTowInformationUIUpdateMessage() : base("") { }
        public BasicTowInformationUIUpdateMessage(string carId, Guid targetControlId, int? nonTowPosition, int? nonTowBestLapNumber, double? nonTowBestLapTime) : base(carId, targetControlId, Guid.Empty)
        {
            this.NonTowPosition = nonTowPosition;
            this.NonTowBestLapNumber = nonTowBestLapNumber;
            this.NonTowBestLapTime = nonTowBestLapTime;
        }
        public override IUIUpdateMessage Clone()
        {
            // Takes ItemID, which holds the car ID. The copy's sender is Guid.Empty and its
            // blacklist is empty.
            return new BasicTowInformationUIUpdateMessage(this.ItemID, this.TargetControlID, this.NonTowPosition, this.NonTowBestLapNumber, this.NonTowBestLapTime);
        }
    }
}
