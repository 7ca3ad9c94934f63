// Stand-in for the IndyCar RIS telemetry schema types that the VALRAVIA RIS SDK hands out; no package registry serves them.
namespace IndyCarTelemetrySchema.Types
{
    public class BaseTelemetryList
    {
        public List<BaseTelemetry> BaseTelemetry { get; set; }
    }
}
