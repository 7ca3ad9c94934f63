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

    /// <summary>
    /// Seconds (with their milliseconds as fraction) from 1 January 1970 00:00 to the given date and
    /// time, read as it stands: callers convert to UTC or take off their UTC offset themselves.
    /// </summary>
    public static double GetUnixTimestampMillisecond(this DateTime aDateTime)
    {
        return Math.Round((aDateTime - new DateTime(1970, 1, 1)).TotalMilliseconds) / 1000.0;
    }

    /// <summary>
    /// The UTC date and time that lies the given number of seconds (with their milliseconds as
    /// fraction, as GetUnixTimestampMillisecond gives them) after 1 January 1970 00:00 UTC.
    /// </summary>
    public static DateTime GetDateTimeFromUnixTimestampMillisecond(this double unixTimeStampSeconds)
    {
        return new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(unixTimeStampSeconds);
    }

    /// <summary>
    /// The UTC date and time that lies the given number of seconds (with their milliseconds as
    /// fraction) after 1 January of the given year, 00:00 UTC.
    /// </summary>
    public static DateTime GetDateTimeFromUnixTimestampMillisecond(this int year, double unixTimeStampSeconds)
    {
        return new DateTime(year, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(unixTimeStampSeconds);
    }
}
