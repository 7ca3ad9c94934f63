// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class Section
    {
        public uint Id { get; set; }
        public string Name { get; set; }
        public uint TrackSolutionId { get; set; }
        public int Order { get; set; }
        public bool LapSection { get; set; }
        public bool UseSpeed { get; set; }
        public uint EntryLoopId { get; set; }
        public uint ExitLoopId { get; set; }
        public double Length { get; set; }
    }
}
