namespace BeldeVel.Core.NETStandard.AutoSoftwareUpdate;

/// <summary>
/// A released software version as the update check offers it: its number, date, notes and the
/// address of its download.
/// </summary>
public class SoftwareVersionModel
{
    public string SoftwareVersion { get; set; } = "";

    public DateTime ReleaseDate { get; set; }

    public List<ReleaseNoteModel> ReleaseNotes { get; set; } = new List<ReleaseNoteModel>();

    public string DownloadLink { get; set; } = "";
}
