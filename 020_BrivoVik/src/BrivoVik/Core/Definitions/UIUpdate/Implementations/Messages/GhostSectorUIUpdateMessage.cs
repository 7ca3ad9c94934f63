/*
 * Carries one ghost-sector item for a UI control: lap, sector time, index and name, driver, and
 * which kind of sector value it is. The constructor fixes every value, and the values are exposed
 * read-only.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class GhostSectorUIUpdateMessage:BaseUIUpdateMessage
    {
        /// <summary>
        /// Only five distinct values exist, 0 to 4. Every alias below equals Definition, Last or
        /// Best, so comparisons treat, for example, Lap and Current exactly as Last. A switch
        /// cannot list an alias next to the member it equals.
        /// </summary>
        public enum GhostSectorType
        {
            Last,
            Best,
            Definition,
            eFastestSectors,
            eSectorTimesOfOtherCars,
            // A sector's definition (a column to add), a lap's last sector time and a driver's best,
            // under the names the plug-in sends and each scoreboard reads.
            None = Definition,
            Add = Definition,
            eTriggerSectorSetup = Definition,
            Mixed = Definition,
            GhostSectorVisitation = Definition,
            Final = Definition,
            Current = Last,
            Lap = Last,
            GhostSectorTime = Last,
            Overall = Best,
            Init = Best,
        }

        /// <summary>
        /// Protected backing fields let subclasses set values; other code reads them only through
        /// the getters.
        /// </summary>
        protected int myLapNumber;

        protected double mySectorTime;

        protected int mySectorIndex;

        protected string mySectorName;

        protected string myDriverName;

        protected GhostSectorType myGhostSectorMessageType;

        public int LapNumber
        {
            get { return myLapNumber; }
        }

        public double SectorTime
        {
            get { return mySectorTime; }
        }

        public int SectorIndex
        {
            get { return mySectorIndex; }
        }

        public string SectorName
        {
            get { return mySectorName; }
        }

        public GhostSectorType GhostSectorMessageType
        {
            get { return myGhostSectorMessageType; }
        }

        public string DriverName
        {
            get { return myDriverName; }
        }

        /// <summary>
        /// Item ID is empty and the message type defaults to 0, which is Last.
        /// </summary>
        public GhostSectorUIUpdateMessage():base("")
        { }

        public GhostSectorUIUpdateMessage(string anID, Guid aTargetControlID,
            int aLapNumber, double aSectorTime, int aSectorIndex, string aSectorName, GhostSectorType aGhostSectorMessageType, string aDriverName):base(anID, aTargetControlID, Guid.Empty)
        {
            myLapNumber = aLapNumber;
            mySectorTime = aSectorTime;
            mySectorIndex = aSectorIndex;
            mySectorName = aSectorName;
            myGhostSectorMessageType = aGhostSectorMessageType;
            myDriverName = aDriverName;
        }

        public override IUIUpdateMessage Clone()
        {
            // Rebuilt from the backing fields; the sender is Guid.Empty.
            return new GhostSectorUIUpdateMessage(myItemID, myTargetControlID, myLapNumber, mySectorTime, mySectorIndex, mySectorName, myGhostSectorMessageType, myDriverName);
        }

    }
}
