namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Compares dotted version numbers ("1.2.3.4") part by part as numbers; a missing part counts as 0.
/// </summary>
public static class VersionNumberFunctions
{
    /// <summary>
    /// True when aVersion is the same as or later than aReferenceVersion, e.g. "1.10" against "1.9".
    /// </summary>
    public static bool IsVersionNewerOrEqual(string aVersion, string aReferenceVersion)
    {
        string[] myParts = (aVersion ?? "").Split('.');
        string[] myReferenceParts = (aReferenceVersion ?? "").Split('.');
        int myCount = Math.Max(myParts.Length, myReferenceParts.Length);
        for (int i = 0; i < myCount; i++)
        {
            long myPart = i < myParts.Length && long.TryParse(myParts[i], out long p) ? p : 0;
            long myReferencePart = i < myReferenceParts.Length && long.TryParse(myReferenceParts[i], out long r) ? r : 0;
            if (myPart != myReferencePart) return myPart > myReferencePart;
        }
        return true;
    }
}
