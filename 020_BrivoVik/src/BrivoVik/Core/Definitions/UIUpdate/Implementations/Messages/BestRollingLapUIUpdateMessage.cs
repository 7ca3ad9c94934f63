/*
 * Carries one car's best rolling lap time, its best level, the driver and per-sector times keyed
 * by string as a UI update message.
 */
using System;
using System.Collections.Generic;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.DataContainers;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class BestRollingLapUIUpdateMessage : BaseUIUpdateMessage
    {
        public double BestRollingLapTime { get; set; }
        public eBestType BestLevel { get; set; }

        public string DriverID { get; set; }

        public Dictionary<string, double> ListOfSectorTimes { get; set; }

        /// <summary>
        /// Passes an empty string as the first base argument and leaves every property at its
        /// default, with ListOfSectorTimes null.
        /// </summary>
        public BestRollingLapUIUpdateMessage()
            : base("")
        {

        }

        /// <summary>
        /// Always passes Guid.Empty as the third base argument.
        /// </summary>
        public BestRollingLapUIUpdateMessage(string aCarID, Guid aControlID, double aBestRollingLapTime, eBestType aBestLevel, string aDriverID, Dictionary<string, double> aListOfSectorTimes)
            : base(aCarID, aControlID, Guid.Empty)
        {
            BestRollingLapTime = aBestRollingLapTime;
            BestLevel = aBestLevel;
            DriverID = aDriverID;
            ListOfSectorTimes = aListOfSectorTimes;
        }

        /// <summary>
        /// The copy shares the same sector-time dictionary instance, so changing its entries
        /// affects both messages.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new BestRollingLapUIUpdateMessage(ItemID, TargetControlID, BestRollingLapTime, BestLevel, DriverID, ListOfSectorTimes);
        }
    }
}
