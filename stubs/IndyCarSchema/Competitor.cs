// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class Competitor
    {
        public string CarNo { get; set; }
        public string Class { get; set; }
        public uint? RunId { get; set; }
        public uint DriverId { get; set; }
        public uint EntrantId { get; set; }
    }
}
