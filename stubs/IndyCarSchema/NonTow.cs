// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class NonTow
    {
        public uint Rank { get; set; }
        public uint Lap { get; set; }
        public long Time { get; set; }
    }
}
