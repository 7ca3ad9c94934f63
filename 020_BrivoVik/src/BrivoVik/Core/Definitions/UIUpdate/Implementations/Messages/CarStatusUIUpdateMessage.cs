/*
 * Reports a car's status together with session time and time of day as a UI update message for one
 * car.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core.Definitions.Enums;
using Newtonsoft.Json;
using BeldeVel.Core;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class CarStatusUIUpdateMessage : BaseUIUpdateMessage
    {
		public CarStatusUIUpdateMessage() : base("")
		{
		}
        /// <summary>
        /// StdProperty
        /// </summary>
        [JsonProperty(PropertyName = "cs")]
        public eCarStatus CarStatus { get; set; }

        public double SessionTime { get; set; }

        public double TimeOfDay { get; set; }

	
        /// <summary>
        /// Passes Guid.Empty as the third base argument; the two times are stored as given, with no
        /// conversion.
        /// </summary>
        public CarStatusUIUpdateMessage(string aCarID, Guid aTargetControlID, eCarStatus aCarStatus, double sessionTime, double timeOfDay) : base(aCarID, aTargetControlID, Guid.Empty)
		{
			CarStatus = aCarStatus;
            SessionTime = sessionTime;
            TimeOfDay = timeOfDay;
		}

        /// <summary>
        /// Rebuilds from the base fields myItemID and myTargetControlID plus the three values.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new CarStatusUIUpdateMessage(myItemID, myTargetControlID, CarStatus, SessionTime, TimeOfDay);
        }
    }
}
