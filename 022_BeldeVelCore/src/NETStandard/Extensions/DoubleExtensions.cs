namespace BeldeVel.Core.NETStandard.Extensions;

/// <summary>
/// Checks on time values where -1, NaN or Double.MaxValue stand for "not known".
/// </summary>
public static class DoubleExtensions
{
    /// <summary>
    /// True for a finite value of 0 or more that is not Double.MaxValue.
    /// </summary>
    public static bool IsValid(this double aValue) =>
        !double.IsNaN(aValue) && !double.IsInfinity(aValue) && aValue >= 0 && aValue != double.MaxValue;
}
