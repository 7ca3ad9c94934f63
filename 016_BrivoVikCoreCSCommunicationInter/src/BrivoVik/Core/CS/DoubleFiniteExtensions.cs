namespace BrivoVik.Core.CS;

/// <summary>
/// double.IsFinite, which .NET Framework 4.8 lacks: true for any value that is neither NaN nor
/// infinite.
/// </summary>
internal static class DoubleFiniteExtensions
{
    extension(double)
    {
        public static bool IsFinite(double d) => !double.IsNaN(d) && !double.IsInfinity(d);
    }
}
