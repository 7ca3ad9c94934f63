// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class OvalQualifying
    {
        public QualifyingStatus Status { get; set; }
        public long TotalTime { get; set; }
        public Dictionary<int, ulong> Times { get; set; }
        public Dictionary<int, OvalDHQualifying> OvalDHQualifying { get; set; }
    }
}
