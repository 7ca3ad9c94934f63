// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class LineCrossing
    {
        public uint RunId { get; set; }
        public string CarNo { get; set; }
        public uint LoopId { get; set; }
        public long LineCrossingTimeTicks { get; set; }
        public TimeSpan ElapsedTime { get; set; }
        public bool IsInPit { get; set; }
        public bool Resend { get; set; }
        public FlagState TrackState { get; set; }
        public CarTelemetry Telemetry { get; set; }
    }
}
