using System.Globalization;

namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Number parsing and list joining for text read from timing files and written to settings.
/// </summary>
public static class StringFunctions
{
    /// <summary>
    /// Reads a number written with a point or, failing that, a comma as decimal separator,
    /// whatever the current culture. Text that is no number (or null) gives NaN, which the callers
    /// test for.
    /// </summary>
    public static double ParseStringAsDouble(string aString)
    {
        if (aString == null)
            return double.NaN;

        var text = aString.Trim();
        if (double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var result))
            return result;
        if (double.TryParse(text.Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture, out result))
            return result;
        return double.NaN;
    }

    /// <summary>
    /// The items joined by commas, numbers in invariant form.
    /// </summary>
    public static string ConvertListToCSVString<T>(IEnumerable<T> aList) => ConvertListToString(aList, ',');

    /// <summary>
    /// The items joined by aSeparator, numbers in invariant form.
    /// </summary>
    public static string ConvertListToString<T>(IEnumerable<T> aList, char aSeparator) =>
        string.Join(aSeparator.ToString(), aList.Select(x => Convert.ToString(x, CultureInfo.InvariantCulture)));
}
