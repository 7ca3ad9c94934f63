/*
 * Opens each given path as a read-only FileStream and wraps it with its bare file name; the caller
 * must dispose the returned items. FileReaderResult exposes an optional data file.
 */
using BeldeVel.Core.NETStandard.Helpers;

namespace BeldeVel.DataFileAccess.Core.Interfaces;


public static class FileReaderHelpers
{
    public static List<DataFileStreamInfo> GetDataFileStreamInfosFromPaths(List<string>? filePaths)
    {
	var returnList = new List<DataFileStreamInfo>();
	foreach (var filePath in filePaths)
	{
	    var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read);
	    returnList.Add(new DataFileStreamInfo(stream, Path.GetFileName(filePath)));
	}

	return returnList;
    }
}

public class FileReaderResult
{
    public IDataFile? DataFile { get; }
}
