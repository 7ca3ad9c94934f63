/*
 * Reports a best speed-trap reading for a car as a UI update message, with lap, trap index and
 * name, driver, best type and stint. Lap, speed, trap and driver values live in protected fields
 * behind read-only properties, so outside code can set them only through the constructor.
 */
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class BestSpeedTrapUIUpdateMessage : BaseUIUpdateMessage
    {
        protected int myLapNumber;
        protected double myTrapSpeed;
        protected int myTrapIndex;
        protected string myTrapName;
        protected string myDriverName;

        public string CarID { get; set; }
        public string CategoryID { get; set; }

        public int LapNumber => myLapNumber;
        public double TrapSpeed => myTrapSpeed;
        public int TrapIndex => myTrapIndex;
        public string TrapName => myTrapName;
        public string DriverName => myDriverName;
        public eBestType BestSectorType { get; set; }
        public Guid StintID { get; set; }

        public BestSpeedTrapUIUpdateMessage()
            : base("")
        {

        }
        /// <summary>
        /// aTrapName comes before aDriverName in the parameter list; swapping the two string
        /// arguments at a call site still compiles but exchanges the names.
        /// </summary>
        public BestSpeedTrapUIUpdateMessage(Guid aTargetControlID, string aCarID, string aCategoryID, int aLapNumber, double aTrapSpeed, int aTrapIndex, string aTrapName, string aDriverName, eBestType aBestSectorType, Guid aStintID)
            : base("All", aTargetControlID, Guid.Empty)
        {
            CarID = aCarID;
            CategoryID = aCategoryID;
            myLapNumber = aLapNumber;
            myTrapSpeed = aTrapSpeed;
            myTrapIndex = aTrapIndex;
            myDriverName = aDriverName;
            myTrapName = aTrapName;
            BestSectorType = aBestSectorType;
            StintID = aStintID;
        }

        /// <summary>
        /// Reads the protected fields and the base myTargetControlID directly and passes them back
        /// in constructor order.
        /// </summary>
        public override IUIUpdateMessage Clone()
        {
            return new BestSpeedTrapUIUpdateMessage(myTargetControlID, CarID, CategoryID, myLapNumber, myTrapSpeed, myTrapIndex, myTrapName, myDriverName, BestSectorType,StintID);
        }
    }
}
