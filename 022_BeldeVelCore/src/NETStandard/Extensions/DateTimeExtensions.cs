namespace BeldeVel.Core.NETStandard.Extensions;

/// <summary>
/// Date and time conversions of Unix timestamps.
/// </summary>
public static class DateTimeExtensions
{
    /// <summary>
    /// The UTC date and time that lies the given number of seconds after 1 January 1970 00:00 UTC.
    /// </summary>
    public static DateTime GetDateTimeFromUnixTimestamp(this int unixTimeStamp)
    {
        return new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(unixTimeStamp);
    }
}
