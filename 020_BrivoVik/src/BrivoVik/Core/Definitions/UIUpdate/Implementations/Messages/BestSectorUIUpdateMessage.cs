/*
 * Describes a new best time for one sector of a car as a UI update message. It also carries the
 * category, driver, lap, sector type, stint and an array of theoretical best values, and is built
 * with "All" as its first base argument. The array is held in a protected field and exposed
 * through a read-only property.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class BestSectorUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// Set only by the constructor or by subclasses; the parameterless constructor leaves it
        /// null.
        /// </summary>
        protected double[] myNewTheoreticalBest;
        public double[] NewTheoreticalBestLap
        {
            get { return myNewTheoreticalBest; }
        }

        public string SectorName { get; set; }

        public int SectorIndex { get; set; }
        public string CarID { get; set; }
        public string CategoryID { get; set; }
        public double SectorTime { get; set; }

        public eBestType BestType { get; set; }
        public string BestDriver { get; set; }
        public int BestLapIn { get; set; }
        public eSectorTypes SectorType { get; set; }
        public Guid StintID { get; set; }

        public BestSectorUIUpdateMessage()
            : base("")
        {

        }
        public BestSectorUIUpdateMessage(Guid aTargetControlID, string aCarID, string aCategoryID, string aSectorName, int aSectorIndex, double aSectorTime, eBestType aBestType, string aBestDriver, int aBestIn, eSectorTypes aSectorType, double[] aNewTheoreticalBest, Guid aStintID)
            : base("All", aTargetControlID, Guid.Empty)
        {
            CarID = aCarID;
            CategoryID = aCategoryID;
            SectorTime = aSectorTime;
            BestType = aBestType;
            BestDriver = aBestDriver;
            BestLapIn = aBestIn;
            SectorName = aSectorName;
            SectorIndex = aSectorIndex;
            SectorType = aSectorType;
            myNewTheoreticalBest = aNewTheoreticalBest;
            StintID = aStintID;
        }

        /// <summary>
        /// Rebuilds the message through the full constructor, so the argument order here must match
        /// that constructor exactly; the copy shares the same theoretical-best array instance.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new BestSectorUIUpdateMessage(TargetControlID, CarID, CategoryID, SectorName, SectorIndex, SectorTime, BestType, BestDriver, BestLapIn, SectorType, myNewTheoreticalBest, StintID);
        }
    }
}
