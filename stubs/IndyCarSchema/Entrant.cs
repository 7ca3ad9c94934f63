// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class Entrant
    {
        public uint Id { get; set; }
        public uint TeamId { get; set; }
        public string Engine { get; set; }
    }
}
