using System.Text.Json;

namespace BrivoVik.WinFormsControls.GpsData;

/// <summary>
/// One GPS point of a lap in the GPS speed trace: where and when it was received, its speed
/// (m/s, as fed and as the acceleration filter reads it; km/h for the graph) and the distance
/// into the lap worked out from the points before it, with the flags the speed filters and the
/// acceleration calculation set. OtherData holds the extra channels
/// (throttle, brake, ...) that the database keeps as a JSON object in OtherDataString.
/// </summary>
public class LapGpsDataPoint
{
    public DateTime ReceiveTime { get; set; }
    public double Latitude { get; set; }
    public double Longitude { get; set; }
    public string GPSType { get; set; }
    public double Speed { get; set; }
    public double SpeedForGraph => Speed * 3.6;
    public bool SpeedValid { get; set; }
    public double Distance { get; set; }
    public bool DistanceValid { get; set; }
    public double Time { get; set; }
    public double? Acceleration { get; set; }
    /// <summary>
    /// The time step the acceleration filter fitted to a repaired point.
    /// </summary>
    public double Period { get; set; }
    public bool AccelFilterPassed { get; set; }
    public ePedalPosition? PedalPosition { get; set; }
    public Dictionary<string, double?> OtherData { get; set; }

    public string OtherDataString
    {
        set => OtherData = string.IsNullOrEmpty(value) ? null : JsonSerializer.Deserialize<Dictionary<string, double?>>(value);
    }

    public double GetOffsetDistance(double anOffset) => Distance + anOffset;

    public bool CanBeUsedForAccelerationDerivative() => SpeedValid && DistanceValid;
}
