// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class Lap
    {
        public uint RunId { get; set; }
        public string CarNo { get; set; }
        public uint LapCount { get; set; }
        public long LapTime { get; set; }
        public long EntryTime { get; set; }
        public TimeSpan ElapsedTime { get; set; }
        public bool Pit { get; set; }
        public FlagState FlagState { get; set; }
        public LapState LapState { get; set; }
    }
}
