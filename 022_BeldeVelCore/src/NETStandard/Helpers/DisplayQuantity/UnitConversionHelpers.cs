namespace BeldeVel.Core.NETStandard.Helpers.DisplayQuantity;

/// <summary>
/// Converts values between unit symbols of one quantity through that quantity's base unit.
/// </summary>
public static class UnitConversionHelpers
{
    // unit symbol -> (quantity, factor to the quantity's base unit)
    private static readonly Dictionary<string, (string Quantity, double Factor)> Units = new(StringComparer.OrdinalIgnoreCase)
    {
        { "m", ("length", 1.0) },
        { "mm", ("length", 0.001) },
        { "cm", ("length", 0.01) },
        { "km", ("length", 1000.0) },
        { "in", ("length", 0.0254) },
        { "ft", ("length", 0.3048) },
        { "mile", ("length", 1609.344) },
        { "m/s", ("velocity", 1.0) },
        { "km/h", ("velocity", 1.0 / 3.6) },
        { "kph", ("velocity", 1.0 / 3.6) },
        { "mph", ("velocity", 0.44704) },
        { "rad/s", ("angularvelocity", 1.0) },
        { "rpm", ("angularvelocity", 2 * Math.PI / 60.0) },
        { "rps", ("angularvelocity", 2 * Math.PI) },
        { "krpm", ("angularvelocity", 2000 * Math.PI / 60.0) },
        { "Pa", ("pressure", 1.0) },
        { "kPa", ("pressure", 1000.0) },
        { "mbar", ("pressure", 100.0) },
        { "bar", ("pressure", 100000.0) },
        { "psi", ("pressure", 6894.757293168) },
        { "rad", ("angle", 1.0) },
        { "deg", ("angle", Math.PI / 180.0) },
    };

    /// <summary>
    /// The value given in <paramref name="fromUnit"/> expressed in <paramref name="toUnit"/>, or null
    /// when either unit is unknown or the two measure different quantities.
    /// </summary>
    public static double? ConvertToDisplayValue(double value, string fromUnit, string toUnit)
    {
        if (fromUnit == null || toUnit == null)
            return null;
        if (string.Equals(fromUnit, toUnit, StringComparison.OrdinalIgnoreCase))
            return value;
        if (!Units.TryGetValue(fromUnit, out var from) || !Units.TryGetValue(toUnit, out var to) || from.Quantity != to.Quantity)
            return null;
        return value * from.Factor / to.Factor;
    }
}
