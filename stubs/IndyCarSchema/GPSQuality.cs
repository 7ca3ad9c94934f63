// Stand-in for the IndyCar RIS telemetry schema types that the VALRAVIA RIS SDK hands out; no package registry serves them.
namespace IndyCarTelemetrySchema.Types
{
    public enum GPSQuality
    {
        NoFix,
        Fix,
        DifferentialFix,
        RtkFixed,
        RtkFloat,
    }
}
