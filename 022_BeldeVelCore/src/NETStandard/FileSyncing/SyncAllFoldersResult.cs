namespace BeldeVel.Core.NETStandard.FileSyncing;

/// <summary>
/// The outcome of one HttpFileSync.SyncAllFolders run.
/// </summary>
public class SyncAllFoldersResult
{
    /// <summary>
    /// False when the listing could not be read or a file failed to download.
    /// </summary>
    public bool Success { get; set; }

    /// <summary>
    /// Files written to the target folder because they were missing or differed.
    /// </summary>
    public int NumberOfFilesDownloaded { get; set; }
}
