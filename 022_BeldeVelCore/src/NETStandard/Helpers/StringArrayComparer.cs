namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Compares id arrays (e.g. the values of a series builder node) element by element.
/// </summary>
public static class StringArrayComparer
{
    /// <summary>
    /// True when both arrays have the same length and the same strings in the same order
    /// (two missing arrays count as equal).
    /// </summary>
    public static bool Compare(string[] a, string[] b)
    {
        if (a == null || b == null)
            return a == b;
        if (a.Length != b.Length)
            return false;
        for (var i = 0; i < a.Length; i++)
        {
            if (!string.Equals(a[i], b[i], StringComparison.Ordinal))
                return false;
        }
        return true;
    }
}
