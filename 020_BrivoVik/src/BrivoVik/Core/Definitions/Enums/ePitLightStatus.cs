/*
 * None, NotSet, Undefined and Unknown are distinct values, not aliases.
 */
namespace BrivoVik.Core.Definitions.Enums
{
    public enum ePitLightStatus
    {
        None,
        NotSet,
        Undefined,
        Unknown,
        Blue,
        Green,
        Red,
    }
}
