namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Text forms of lap and session times given in seconds.
/// </summary>
public static class LapTimeStrings
{
    /// <summary>
    /// m:ss.fff below one hour, h:mm:ss.fff from one hour on; a negative time gets a leading minus.
    /// For example 83.456 gives "1:23.456" and 3725.5 gives "1:02:05.500".
    /// </summary>
    public static string GetTimeString(double seconds)
    {
        var sign = seconds < 0 ? "-" : "";
        var time = TimeSpan.FromMilliseconds(Math.Round(Math.Abs(seconds) * 1000.0));
        if (time.TotalHours >= 1.0)
            return sign + ((int)time.TotalHours).ToString() + ":" + time.ToString(@"mm\:ss\.fff");
        return sign + time.Minutes.ToString() + ":" + time.ToString(@"ss\.fff");
    }
}
