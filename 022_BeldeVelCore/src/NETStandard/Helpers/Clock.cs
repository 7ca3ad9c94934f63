namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// The local wall clock, read through one place.
/// </summary>
public static class Clock
{
    public static DateTime Now()
    {
        return DateTime.Now;
    }
}
