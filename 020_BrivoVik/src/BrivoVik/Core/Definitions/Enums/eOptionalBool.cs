namespace BrivoVik.Core.Definitions.Enums;

/// <summary>
/// A yes/no value passed where a number is taken (e.g. a competitor's transponder flag).
/// </summary>
public enum eOptionalBool
{
    False = 0,
    True = 1
}
