using System;

namespace BrivoVik.Core.Definitions.Communication.SwissTimingKafka;

/// <summary>
/// One weather reading; each value is null when the station does not send it.
/// </summary>
public class WeatherData
{
    public DateTimeOffset Timestamp { get; set; }

    public double? AirTemp { get; set; }

    public double? TrackTemp { get; set; }

    public double? WindSpeed { get; set; }

    public double? WindDirection { get; set; }

    public double? AirPressure { get; set; }
}
