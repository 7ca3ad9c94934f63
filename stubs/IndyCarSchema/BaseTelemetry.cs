// Stand-in for the IndyCar RIS telemetry schema types that the VALRAVIA RIS SDK hands out; no package registry serves them.
namespace IndyCarTelemetrySchema.Types
{
    public class BaseTelemetry
    {
        public string Number { get; set; }
        public DateTimeOffset TimeOfDay { get; set; }
        public double Speed { get; set; }
        public int RPM { get; set; }
        public int Gear { get; set; }
        public double Brake { get; set; }
        public double Throttle { get; set; }
        public double Steering { get; set; }
        public HybridData HybridData { get; set; }
    }
}
