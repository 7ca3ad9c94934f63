// Stand-in for the IndyCar RIS telemetry schema types that the VALRAVIA RIS SDK hands out; no package registry serves them.
namespace IndyCarTelemetrySchema.Types
{
    public class LocationTelemetryList
    {
        public List<LocationTelemetry> LocationTelemetry { get; set; }
    }
}
