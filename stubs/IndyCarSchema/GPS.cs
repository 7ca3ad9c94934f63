// Stand-in for the IndyCar RIS telemetry schema types that the VALRAVIA RIS SDK hands out; no package registry serves them.
namespace IndyCarTelemetrySchema.Types
{
    public class GPS
    {
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public double Speed { get; set; }
        public GPSQuality GPSQuality { get; set; }
    }
}
