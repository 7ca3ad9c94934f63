// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class Results
    {
        public uint RunId { get; set; }
        public string CarNo { get; set; }
        public uint Rank { get; set; }
        public uint StartPosition { get; set; }
        public uint LiveRank { get; set; }
        public uint LapsLed { get; set; }
        public long TotalTime { get; set; }
        public TrackMarker Marker { get; set; }
        public CarTelemetry Telemetry { get; set; }
        public BestLap BestLap { get; set; }
        public LiveDiff LiveDiff { get; set; }
        public NonTow NonTow { get; set; }
        public OvalQualifying OvalQualifying { get; set; }
        public Points Points { get; set; }
    }
}
