/*
 * Unit system for shown values; Imperial is zero and so the default.
 */
namespace BrivoVik.Core.Definitions.Enums
{
    public enum eUnitsScheme
    {
        Imperial,
        Metric,
    }
}
