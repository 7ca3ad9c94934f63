using System;

namespace BrivoVik.Core.Definitions.Communication.SwissTimingKafka;

/// <summary>
/// One position and telemetry sample of a tracking device, as the TrackingItems topic carries it.
/// Every reading may be absent.
/// </summary>
public class TrackingItem
{
    public int DeviceId { get; set; }

    public DateTimeOffset Time { get; set; }

    public double? Latitude { get; set; }

    public double? Longitude { get; set; }

    public double? GpsSpeed { get; set; }

    public double? GpsAccuracy { get; set; }

    public double? Brake { get; set; }

    public double? Throttle { get; set; }

    public double? Steering { get; set; }

    public double? RPM { get; set; }

    public double? Gear { get; set; }

    public double? LateralAcceleration { get; set; }

    public double? LongitudinalAcceleration { get; set; }
}
