using System.Globalization;

namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Text forms that do not depend on the current culture.
/// </summary>
public static class InvariantStringExtensions
{
    public static string ToStringInvariant(this double value) => value.ToString(CultureInfo.InvariantCulture);

    public static string ToStringInvariant(this Guid value) => value.ToString();

    public static string ToStringInvariant(this object value) => Convert.ToString(value, CultureInfo.InvariantCulture);
}
