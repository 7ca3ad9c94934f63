using BeldeVel.Core.Units;

namespace BeldeVel.Core.NETStandard.Helpers.DisplayQuantity;

/// <summary>
/// The dimensions whose values have units to convert between, with each one's display unit.
/// </summary>
public static class DimensionInfo
{
    private static readonly Dictionary<eDimension, string> DisplayUnits = new()
    {
        { eDimension.Distance, "m" },
        { eDimension.Velocity, "km/h" },
        { eDimension.EngineSpeed, "rpm" },
        { eDimension.Pressure, "bar" },
        { eDimension.Angle, "deg" },
    };

    public static bool ContainsKey(eDimension dimension) => DisplayUnits.ContainsKey(dimension);
}
