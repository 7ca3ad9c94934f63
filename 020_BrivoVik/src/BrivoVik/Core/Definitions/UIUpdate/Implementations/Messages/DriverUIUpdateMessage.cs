/*
 * Read-only snapshot of one driver's time figures for a UI control: laps, driving and rest time, a
 * corrected driving time, time in the last six hours and five optional countdowns. Every value is
 * set by the full constructor and exposed without a setter. A message therefore changes only by
 * building a new one, which is what Clone does.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class DriverUIUpdateMessage:BaseUIUpdateMessage
    {
        protected int myNumberOfLaps;
        protected double myDrivingTime;
        protected double myCorrectedDrivingTime;
        protected string myDriverName;
        protected string myDriverCategorisation;
        protected double myRestTime;
        /// <summary>
        /// Private, unlike the other backing fields, so subclasses can read it only through
        /// DrivingTimeInLast6Hours.
        /// </summary>
        private double myDrivingTimeInLast6Hours;

        public int NumberOfLaps
        {
            get { return myNumberOfLaps; }
        }

        public double DrivingTime
        {
            get { return myDrivingTime; }
        }
        
        public double RestTime
        {
            get { return myRestTime; }
        }

        public double CorrectedDrivingTime
        {
            get { return myCorrectedDrivingTime; }
        }

        public string DriverName
        {
            get { return myDriverName; }
        }

        public string DriverCategorisation
        {
            get { return myDriverCategorisation; }
        }

        public double DrivingTimeInLast6Hours
        {
            get { return myDrivingTimeInLast6Hours; }
        }

        /// <summary>
        /// Null means no value was supplied; the parameterless constructor leaves all five
        /// countdowns null.
        /// </summary>
        public double? TimeUntilMaxDrivingTimeReached { get; }

        public double? TimeUntilMinDrivingTimeReached { get; }

        public double? TimeUntilViolate4in6 { get; }

        public double? TimeToGetBackInCarForFourHourStint { get; }

        public double? ElapsedTimeCanFinishRaceWithNoDriverChange { get; }

        /// <summary>
        /// Item ID is empty and every numeric field is 0.
        /// </summary>
        public DriverUIUpdateMessage() : base("")
        { }

        /// <summary>
        /// Rest time is the last parameter, after the five nullable values, even though it sits
        /// beside driving time among the fields. Callers and Clone must keep this order.
        /// </summary>
        public DriverUIUpdateMessage(string anID, Guid aTargetControlID, string aDriverName, string aDriverCategorisation, int aNumberOfLaps,
            double aDrivingTime, double aCorrectedDrivingTime, double aDrivingTimeInLast6Hours,
            double? timeUntilMaxDrivingTimeReached, double? timeUntilMinDrivingTimeReached, double? timeUntilViolate4in6, double? timeToGetBackInCarForFourHourStint, double? elapsedTimeCanFinishRaceWithNoDriverChange, double aRestTime) :
            base(anID, aTargetControlID, Guid.Empty)
        {
            myDriverName = aDriverName;
            myDriverCategorisation = aDriverCategorisation;
            myDrivingTime = aDrivingTime;
            myCorrectedDrivingTime = aCorrectedDrivingTime;
            myNumberOfLaps = aNumberOfLaps;
            myDrivingTimeInLast6Hours = aDrivingTimeInLast6Hours;

            TimeUntilMaxDrivingTimeReached = timeUntilMaxDrivingTimeReached;
            TimeUntilMinDrivingTimeReached = timeUntilMinDrivingTimeReached;
            TimeUntilViolate4in6 = timeUntilViolate4in6;
            TimeToGetBackInCarForFourHourStint = timeToGetBackInCarForFourHourStint;
            ElapsedTimeCanFinishRaceWithNoDriverChange = elapsedTimeCanFinishRaceWithNoDriverChange;

            myRestTime = aRestTime;
        }

        public override IUIUpdateMessage Clone()
        {
            // Arguments follow the constructor's parameter order exactly; swapping two doubles
            // would still compile and silently mix up the values.
            return new DriverUIUpdateMessage(myItemID, myTargetControlID, myDriverName, myDriverCategorisation, myNumberOfLaps, myDrivingTime, myCorrectedDrivingTime, myDrivingTimeInLast6Hours,
                TimeUntilMaxDrivingTimeReached, TimeUntilMinDrivingTimeReached, TimeUntilViolate4in6, TimeToGetBackInCarForFourHourStint, ElapsedTimeCanFinishRaceWithNoDriverChange, RestTime);
        }
    }
}
