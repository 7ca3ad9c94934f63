// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class Loop
    {
        public uint Id { get; set; }
        public string Name { get; set; }
        public bool IsInPit { get; set; }
        public bool IsLapCounter { get; set; }
        public bool IsPitIn { get; set; }
        public bool IsPitOut { get; set; }
    }
}
