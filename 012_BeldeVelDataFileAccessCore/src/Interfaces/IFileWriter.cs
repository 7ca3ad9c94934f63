/*
 * Writes a data file to a path and reports success, together with the new file.
 */
namespace BeldeVel.DataFileAccess.Core.Interfaces;

public interface IFileWriter
{
    FileWriterResult WriteFile(string filePath, IDataFile dataFile);
}
