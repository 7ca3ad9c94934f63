// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class TrackSolution
    {
        public uint Id { get; set; }
        public string Name { get; set; }
        public uint TrackId { get; set; }
        public double Length { get; set; }
    }
}
