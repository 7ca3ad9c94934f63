using System.Globalization;

namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Text forms of property values that read back the same on any machine.
/// </summary>
public static class PropertyHelper
{
    /// <summary>
    /// The value in the invariant culture; an empty string for null.
    /// </summary>
    public static string ToStringInvariant(IFormattable value)
    {
        return value?.ToString(null, CultureInfo.InvariantCulture) ?? "";
    }

    /// <summary>
    /// Text is the same in every culture; an empty string for null.
    /// </summary>
    public static string ToStringInvariant(string value)
    {
        return value ?? "";
    }
}
