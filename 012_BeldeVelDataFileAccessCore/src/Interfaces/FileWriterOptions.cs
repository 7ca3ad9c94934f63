/*
 * Writer settings and outcome. OpenNewFile defaults to true, and ChannelNameMapping is an optional
 * name map. A result records success and, optionally, the newly written data file.
 */
namespace BeldeVel.DataFileAccess.Core.Interfaces;

public class FileWriterOptions
{
    public bool OpenNewFile { get; set; } = true;
    public Dictionary<string,string>? ChannelNameMapping { get; set; }
}

public class FileWriterResult
{
    public FileWriterResult(bool successful)
    {
	Successful = successful;
    }

    public FileWriterResult(bool successful, IDataFile? newDataFile)
    {
	Successful = successful;
	NewDataFile = newDataFile;
    }

    public bool Successful { get; }

    public IDataFile? NewDataFile { get; }
}
