/*
 * Carries a best-lap result for a car, with its category, lap time, type, driver, lap, elapsed
 * time, lap and stint IDs and sector information, to a target control. BestSectorTimeInfo holds
 * one sector's name, time and extra information.
 */
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using Newtonsoft.Json;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class BestLapUIUpdateMessage : BaseUIUpdateMessage
    {
        #region Public Attributes

        /// <summary>
        /// Newtonsoft.Json writes this as "cid" and LapTime as "lt"; the other properties keep
        /// their own names.
        /// </summary>
        [JsonProperty(PropertyName = "cid")]
        public System.String CarID { get; set; }

		public String CategoryID { get; set; }

        [JsonProperty(PropertyName = "lt")]
        public System.Double LapTime { get; set; }

        public eBestType BestType { get; set; }
        public String BestDriver { get; set; }
        public int BestLapIn { get; set; }
        public Double TimeElapsed { get; set; }
        public Guid BestLapID { get; set; }
        public Guid StintID { get; set; }
        public BestLapBestSectorsInformation BestLapBestSectorsInformation { get; set; }
        #endregion

        #region Constructors

        /// <summary>
        /// Leaves the item ID empty, while the full constructor always sets it to "All".
        /// </summary>
        public BestLapUIUpdateMessage() : base("") { }
        public BestLapUIUpdateMessage(Guid aTargetControlID,
            String aCarID,
            String aCategoryID,
            Double aLapTime,
            eBestType aBestType,
            String aBestDriver,
            int aBestIn,
            Double aTimeElapsed,
            Guid aBestLapID,
            Guid aStintID,
            BestLapBestSectorsInformation bestLapBestSectorsInformation)
            : base("All", aTargetControlID, Guid.Empty)
        {
            CarID = aCarID;
            CategoryID = aCategoryID;
            LapTime = aLapTime;
            BestType = aBestType;
            BestDriver = aBestDriver;
            BestLapIn = aBestIn;
            TimeElapsed = aTimeElapsed;
            BestLapID = aBestLapID;
            StintID = aStintID;
            BestLapBestSectorsInformation = bestLapBestSectorsInformation;
        }

        #endregion

        public override IUIUpdateMessage Clone()
        {
            // The item ID is not passed, because the constructor sets "All" again. The sender
            // stays Guid.Empty and the blacklist is empty.
            return new BestLapUIUpdateMessage(this.myTargetControlID, this.CarID, this.CategoryID, this.LapTime, this.BestType, this.BestDriver, this.BestLapIn, this.TimeElapsed, this.BestLapID, this.StintID, this.BestLapBestSectorsInformation);
        }
    }

    public class BestSectorTimeInfo
    {
        /// <summary>
        /// Leaves SectorName and BestLapExtraInfo null and SectorTime at 0.
        /// </summary>
        public BestSectorTimeInfo() { }
        public BestSectorTimeInfo(string sectorName, double sectorTime, BestLapExtraInfo bestLapExtraInfo)
        {
            this.SectorName = sectorName;
            this.SectorTime = sectorTime;
            this.BestLapExtraInfo = bestLapExtraInfo;
        }

        public string SectorName { get; set; }
        public double SectorTime { get; set; }
        public BestLapExtraInfo BestLapExtraInfo { get; set; }
    }
}
