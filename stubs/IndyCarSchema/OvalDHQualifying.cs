// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class OvalDHQualifying
    {
        public uint Rank { get; set; }
        public QualifyingStatus Status { get; set; }
        public long Diff { get; set; }
    }
}
