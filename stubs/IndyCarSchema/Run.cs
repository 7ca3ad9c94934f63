// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class Run
    {
        public uint Id { get; set; }
        public string Name { get; set; }
        public bool Active { get; set; }
        public RunType RunType { get; set; }
        public FlagState CurrentFlagState { get; set; }
        public long ElapsedStartTime { get; set; }
        public uint EventId { get; set; }
        public uint TrackSolutionId { get; set; }
        public uint FinishAtLap { get; set; }
        public FlagTotalTime FlagTotalTime { get; set; }
        public double StartTime { get; set; }
        public long TimeToGo { get; set; }

        /// <summary>StartTime, seconds since midnight UTC of the run's day, as a date and time of today.</summary>
        public DateTime StartTimeAsDateTime() => DateTime.UtcNow.Date.AddSeconds(StartTime);
    }
}
