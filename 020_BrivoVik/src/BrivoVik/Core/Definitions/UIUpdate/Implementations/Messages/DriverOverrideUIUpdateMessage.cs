/*
 * Carries a driver ID for one stint of a car, identified by stint ID and stint number, as a UI
 * update message.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BeldeVel.Core;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class DriverOverrideUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// A public field rather than a property; it is set by the constructor and copied by Clone
        /// like the properties.
        /// </summary>
        public Guid StintID;

        /// <summary>
        /// StdProperty
        /// </summary>
	    public int StintNumber { get; set; }

        /// <summary>
        /// StdProperty
        /// </summary>
	    public string DriverID { get; set; }

		public DriverOverrideUIUpdateMessage() : base("")
		{
		}

		/// <summary>
		/// Passes Guid.Empty as the third base argument.
		/// </summary>
		public DriverOverrideUIUpdateMessage(string anID, Guid aTargetControlID, Guid aStintID, int aStintNumber, string aDriverID) : base(anID, aTargetControlID, Guid.Empty)
		{
			StintID = aStintID;
			StintNumber = aStintNumber;
			DriverID = aDriverID;
		}

        public override IUIUpdateMessage Clone()
        {
            return new DriverOverrideUIUpdateMessage(myItemID, myTargetControlID, StintID, StintNumber, DriverID);
        }
    }
}
