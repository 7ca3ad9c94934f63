/*
 * Loads one data file from file paths, open streams or per-lap streams, and returns the reader
 * mode for a given number of streams.
 */
namespace BeldeVel.DataFileAccess.Core.Interfaces;

public interface IFileReader
{
    IDataFile? ReadDataFile(List<string>? filePaths);
    
    IDataFile? ReadDataFile(IEnumerable<DataFileStreamInfo> streams);
    
    IDataFile? ReadDataFile(List<LapDataFileInfo> lapDataFileInfos);

    eFileReaderMode GetFileReaderMode(int numberOfStreams);
}
