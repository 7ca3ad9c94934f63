// Stand-in for the iRacing SDK wrapper (iRacingSdkWrapper.dll), which no package registry serves.
namespace iRacingSdkWrapper
{
    public class TelemetryInfo
    {
        public TelemetryValue<int> SessionNum { get; set; }
        public TelemetryValue<double> SessionTime { get; set; }
        public TelemetryValue<SessionStates> SessionState { get; set; }
        public TelemetryValue<int[]> CarIdxLap { get; set; }
        public TelemetryValue<int[]> CarIdxLapCompleted { get; set; }
        public TelemetryValue<float[]> CarIdxLapDistPct { get; set; }
        public TelemetryValue<bool[]> CarIdxOnPitRoad { get; set; }
    }
}
