namespace BrivoVik.WinFormsControls.Scoreboards;

/// <summary>
/// The seconds flag is set per item, not once for the whole scoreboard.
/// </summary>
public interface ISecondsFormatItem
{
    /// <summary>
    /// We need this because a scoreboard might be showing both seconds and laps, and that causes
    /// problems when we get seconds formatting of laps flowing through
    /// </summary>
    void UpdateIsInSeconds(bool anIsInSeconds);
}
