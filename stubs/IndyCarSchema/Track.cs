// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class Track
    {
        public uint Id { get; set; }
        public double TimeZoneOffset { get; set; }
        public TrackType TrackType { get; set; }
    }
}
