// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
namespace IndyCarSchema.Types
{
    /// <summary>
    /// A car's championship points, for the entrant and for the driver.
    /// </summary>
    public class Points
    {
        public uint Entrant { get; set; }
        public uint Driver { get; set; }
    }
}
