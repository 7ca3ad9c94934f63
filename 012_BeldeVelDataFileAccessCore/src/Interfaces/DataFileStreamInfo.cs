/*
 * Pairs an open stream with a file name for readers. DataFileStreamInfo disposes its stream when
 * it is disposed. LapDataFileInfo adds a file id and a lap time, but it has no disposal of its
 * own.
 */
namespace BeldeVel.DataFileAccess.Core.Interfaces;

public class DataFileStreamInfo : IDisposable
{
    public DataFileStreamInfo(Stream stream, string fileName)
    {
	FileName = fileName;
	Stream = stream;
    }

    public string FileName { get; }
    public Stream Stream { get; }

    public void Dispose()
    {
        Stream.Dispose();
    }
}


public class LapDataFileInfo
{
    public LapDataFileInfo(Stream stream, string fileId, string fileName, double lapTime)
    {
	Stream = stream;
	FileId = fileId;
	FileName = fileName;
	LapTime = lapTime;
    }

    public Stream Stream { get; }
    public string FileId { get; }
    public string FileName { get; }
    public double LapTime { get; }
}
