// Stand-in for the IndyCar RIS telemetry schema types that the VALRAVIA RIS SDK hands out; no package registry serves them.
namespace IndyCarTelemetrySchema.Types
{
    public class HybridData
    {
        public double PctRemain { get; set; }
        public bool DeployActive { get; set; }
        public bool RegenActive { get; set; }
    }
}
