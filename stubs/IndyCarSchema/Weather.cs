// Stand-in for the IndyCar RIS schema types (IndyCarSchema.dll) that the VALRAVIA RIS SDK hands out; no package registry serves them.
using IndyCarSchema.EnumTypes;

namespace IndyCarSchema.Types
{
    public class Weather
    {
        public DateTimeOffset MessageTime { get; set; }
        public string Location { get; set; }
        public double AmbientTemperature { get; set; }
        public double BarometricPressure { get; set; }
        public double RelativeHumidity { get; set; }
        public string WindDirection { get; set; }
        public double WindSpeed { get; set; }
    }
}
