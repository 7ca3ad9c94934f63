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

    /// <summary>
    /// As GetTimeString; without aShowFraction the time is rounded to whole seconds and written
    /// m:ss below one hour, h:mm:ss from one hour on (e.g. 140.4 gives "2:20").
    /// </summary>
    public static string GetTimeString(double seconds, bool aShowFraction)
    {
        if (aShowFraction)
            return GetTimeString(seconds);
        var sign = seconds < 0 ? "-" : "";
        var time = TimeSpan.FromSeconds(Math.Round(Math.Abs(seconds)));
        if (time.TotalHours >= 1.0)
            return sign + ((int)time.TotalHours).ToString() + ":" + time.ToString(@"mm\:ss");
        return sign + time.Minutes.ToString() + ":" + time.ToString(@"ss");
    }

    /// <summary>
    /// Reads a time written as ss.fff, m:ss.fff or h:mm:ss.fff (the form GetTimeString writes) as
    /// seconds; a leading minus makes it negative. Text that does not read as a time gives -1.
    /// For example "1:23.456" gives 83.456 and "00:45:00" gives 2700.
    /// </summary>
    public static double ConvertTimeStringToDouble(string strTime)
    {
        if (string.IsNullOrWhiteSpace(strTime))
            return -1;
        var text = strTime.Trim();
        var sign = 1.0;
        if (text.StartsWith("-"))
        {
            sign = -1.0;
            text = text.Substring(1);
        }
        var seconds = 0.0;
        foreach (var part in text.Split(':'))
        {
            if (!double.TryParse(part, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var value))
                return -1;
            seconds = seconds * 60.0 + value;
        }
        return sign * seconds;
    }

    /// <summary>
    /// As ConvertTimeStringToDouble, with aSeparator between the hours, minutes and seconds in place
    /// of ':' (e.g. 1'23.456 with '\'').
    /// </summary>
    public static double ConvertTimeStringToDouble(string strTime, char aSeparator)
    {
        return ConvertTimeStringToDouble(strTime?.Replace(aSeparator, ':'));
    }

    /// <summary>
    /// As ConvertTimeStringToDouble, the seconds read with aFormatProvider's decimal separator.
    /// </summary>
    public static double ConvertTimeStringToDouble(string strTime, IFormatProvider aFormatProvider)
    {
        var separator = System.Globalization.NumberFormatInfo.GetInstance(aFormatProvider).NumberDecimalSeparator;
        return ConvertTimeStringToDouble(separator == "." ? strTime : strTime?.Replace(separator, "."));
    }

    /// <summary>
    /// m:ss.fff below one hour, h:mm:ss.fff from one hour on, with the milliseconds cut off
    /// (truncated, not rounded); a negative time gets a leading minus. With aPadLeadingUnit the
    /// first unit has two digits as in the column heads "mm:ss.ddd" / "hh:mm:ss.ddd" ("01:23.456"),
    /// without it not ("1:23.456"). The culture gives the decimal separator (current culture if none).
    /// </summary>
    public static string ConvertSecondsToTruncatedStringTimeFormat(double seconds, bool aPadLeadingUnit = false, System.Globalization.CultureInfo culture = null)
    {
        var separator = (culture ?? System.Globalization.CultureInfo.CurrentCulture).NumberFormat.NumberDecimalSeparator;
        var sign = seconds < 0 ? "-" : "";
        var time = TimeSpan.FromMilliseconds(Math.Floor(Math.Abs(seconds) * 1000.0));
        var lead = time.TotalHours >= 1.0 ? (int)time.TotalHours : time.Minutes;
        var text = lead.ToString(aPadLeadingUnit ? "00" : "0") + ":";
        if (time.TotalHours >= 1.0)
            text += time.Minutes.ToString("00") + ":";
        return sign + text + time.Seconds.ToString("00") + separator + time.Milliseconds.ToString("000");
    }

    /// <summary>
    /// As GetTimeString without the fraction, which is cut off (truncated, not rounded): m:ss below
    /// one hour, h:mm:ss from one hour on; a negative time gets a leading minus. For example 83.9
    /// gives "1:23" and 3725.5 gives "1:02:05".
    /// </summary>
    public static string GetTimeStringTruncated(double seconds)
    {
        var sign = seconds < 0 ? "-" : "";
        var time = TimeSpan.FromSeconds(Math.Floor(Math.Abs(seconds)));
        if (time.TotalHours >= 1.0)
            return sign + ((int)time.TotalHours).ToString() + ":" + time.ToString(@"mm\:ss");
        return sign + time.Minutes.ToString() + ":" + time.ToString(@"ss");
    }
}
