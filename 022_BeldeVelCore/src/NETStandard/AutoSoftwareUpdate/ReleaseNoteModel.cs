namespace BeldeVel.Core.NETStandard.AutoSoftwareUpdate;

/// <summary>
/// One line of a version's release notes.
/// </summary>
public class ReleaseNoteModel
{
    public eReleaseNoteType ReleaseNoteType { get; set; }

    public string ReleaseNoteText { get; set; } = "";
}
