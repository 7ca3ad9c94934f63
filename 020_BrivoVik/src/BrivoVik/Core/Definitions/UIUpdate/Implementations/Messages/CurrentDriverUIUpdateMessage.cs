/*
 * Holds a driver name and co-driver flag for one car, passed to the base class with Guid.Empty as
 * the third argument.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BeldeVel.Core;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    /// <summary>
    /// UI update message sent whenever the current driver within the car is changed
    /// </summary>
    public class CurrentDriverUIUpdateMessage : BaseUIUpdateMessage
    {
		/// <summary>
		/// Leaves DriverName null and IsCoDriver false.
		/// </summary>
		public CurrentDriverUIUpdateMessage() : base("")
		{
		}

        public string DriverName { get; set; }

        public bool IsCoDriver { get; set; }


        public CurrentDriverUIUpdateMessage(string aCarID, Guid aTargetControlID, string aDriverName, bool isCoDriver) : base(aCarID, aTargetControlID, Guid.Empty)
		{
			DriverName = aDriverName;
            IsCoDriver = isCoDriver;
        }

        /// <summary>
        /// Reads ItemID and TargetControlID from the base class to rebuild the message.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new CurrentDriverUIUpdateMessage(ItemID, TargetControlID, DriverName, IsCoDriver);
        }
    }
}
