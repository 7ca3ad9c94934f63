/*
 * Holds a fixed start time, end time and driver ID for one planned stint and exposes them through
 * IStint. Each other IStint member implemented here returns a constant (zero, null or Guid.Empty),
 * does nothing, or keeps a value that no code in this class reads.
 */
using BrivoVik.Core;

namespace BrivoVik.StrategySimulation.Planner
{
    public class PlannerDrivingTimeCalculationStint : IStint
    {
        /// <summary>
        /// Values are stored exactly as given. The constructor does not check that endTime is after
        /// startTime or that driverID is non-null.
        /// </summary>
        public PlannerDrivingTimeCalculationStint(double startTime, double endTime, string driverID)
        {
            this.StartTime = startTime;
            this.EndTime = endTime;
            this.DriverID = driverID;
        }

        public double StartTime { get; }

        public double EndTime { get; }

        public string DriverID { get; }

        // The rest of IStint: a planned stint has no laps, energy or index of its own, and the
        // fixed values above are not changed through it.
        string IStint.DriverID { get => DriverID; set { } }
        /// <summary>
        /// These explicit auto-properties return whatever a caller last set through IStint. Nothing
        /// else in the class depends on them.
        /// </summary>
        bool IStint.DriverOverridden { get; set; }
        bool IStint.HasCrossedSectorAfterPitOut { get; set; }
        double? IStint.EnergyAtStintStart { get; set; }
        double? IStint.EnergyConsumedInStint { get; set; }
        double? IStint.EnergyAveragePerGreenLap => null;
        double? IStint.EnergyAveragePerYellowLap => null;
        double? IStint.EnergyAveragePerLap => null;
        Meta.Numerics.Statistics.MultivariateSample IStint.AllLaps { get; set; }
        Guid IStint.StintID => Guid.Empty;
        int IStint.StartingLap => 0;
        int IStint.NumberOfGreenLaps => 0;
        int IStint.TotalNumberOfLaps => 0;
        int IStint.LastLap => 0;
        int IStint.StintIndex => 0;
        void IStint.SetStintIndex(int aStintIndex) { }
        void IStint.UpdateStintStartTime(double aStartTime) { }
        void IStint.UpdateStintStartLapNumber(int aStartingLapNumber) { }
        void IStint.UpdateStintEndTime(double anEndTime) { }
        void IStint.EndStint(bool isEnd, double anEndTime) { }
        int IStint.GetTotalNumberOfLaps(int aNumberOfLapsCompletedOverall) => 0;
        int IStint.GetTotalNumberOfGreenLaps(int aNumberOfLapsCompletedOverall) => 0;
    }
}
