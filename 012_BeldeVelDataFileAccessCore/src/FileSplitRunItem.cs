/*
 * Names a run by id and display name, with optional first and last lap numbers.
 */
namespace BeldeVel.DataFileAccess.Core;

public class FileSplitRunItem
{
    public FileSplitRunItem(string runId, string runName)
    {
	RunId = runId;
	RunName = runName;
    }

    public string RunId { get; set; }
    public string RunName { get; set; }
    public int? StartingLap { get; set; }
    public int? EndLap { get; set; }
}
