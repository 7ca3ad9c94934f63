/*
 * Converts one file by reading the source path with the given reader and passing the loaded data
 * to the given writer. Any exception is logged and gives a false result; a loaded source file is
 * always closed in the finally block.
 */
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.DataFileAccess.Core.Interfaces;
using NLog;
using LogManager = NLog.LogManager;

namespace BeldeVel.DataFileAccess.Core;

public static class ConversionRunner
{
    private static ExtendedLogger _logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

    public static bool Run(IFileReader reader, string sourceFilePath, IFileWriter writer, string targetFilePath)
    {
	IDataFile dataFile = null;
	// Starts as a failure, so an exception before WriteFile returns still makes the method return
	// false.
	FileWriterResult result = new FileWriterResult(false);
	try
	{
	    dataFile = reader.ReadDataFile(new List<string>{ sourceFilePath });

	    result = writer.WriteFile(targetFilePath,dataFile);

	    if (result.Successful)
	    {
		result.NewDataFile.Close();
	    }
	}
	catch (Exception ex)
	{
	    _logger.Error(ex, "{30EB1223-0DC8-4134-9B61-A48B53428AC9}", "Error performing conversion");
	}
	finally
	{
	    if (dataFile != null)
	    {
		dataFile.Close();
	    }
	}

	return result.Successful;
    }
}
