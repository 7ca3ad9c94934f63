namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// ASCII control characters that timing protocols put around their commands.
/// </summary>
public static class ControlCharacters
{
    /// <summary>
    /// Shift In (0x0F).
    /// </summary>
    public const string SI = "\u000F";
}
