namespace BeldeVel.Core.NETStandard.AutoSoftwareUpdate;

/// <summary>
/// The kinds of release note, shown grouped in this order.
/// </summary>
public enum eReleaseNoteType
{
    Feature,
    BugFix,
    Note,
}
