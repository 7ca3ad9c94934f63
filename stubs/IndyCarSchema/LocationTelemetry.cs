// Stand-in for the IndyCar RIS telemetry schema types that the VALRAVIA RIS SDK hands out; no package registry serves them.
namespace IndyCarTelemetrySchema.Types
{
    public class LocationTelemetry
    {
        public string Number { get; set; }
        public DateTimeOffset TimeOfDay { get; set; }
        public GPS GPS { get; set; }
    }
}
