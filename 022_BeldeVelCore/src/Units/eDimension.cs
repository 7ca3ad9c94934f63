namespace BeldeVel.Core.Units;

/// <summary>
/// The physical dimension of a channel's values.
/// </summary>
public enum eDimension
{
    NoDimension,
    eNumeric,
    Distance,
    Velocity,
    EngineSpeed,
    Throttle,
    Pressure,
    Angle,
}
