using BrivoVik.Core;

namespace BrivoVik.StrategySimulation.Planner
{
    /// <summary>
    /// Immutable stint: start, end and driver are fixed when it is constructed.
    /// </summary>
    public class PlannerDrivingTimeCalculationStint : IStint
    {
        public PlannerDrivingTimeCalculationStint(double startTime, double endTime, string driverID)
        {
            this.StartTime = startTime;
            this.EndTime = endTime;
            this.DriverID = driverID;
        }

        public double StartTime { get; }

        public double EndTime { get; }

        public string DriverID { get; }
    }
}
