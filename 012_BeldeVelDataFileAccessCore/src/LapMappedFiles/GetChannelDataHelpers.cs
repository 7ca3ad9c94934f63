using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Core.LapMappedFiles;

public static class GetChannelDataHelpers
{
    /// <summary>
    /// Joins every piece in list order. Returns null when the channel is unknown to dataFile.
    /// </summary>
    public static IEnumerable<double?> GetChannelData<TDataFileContainer,TDataFile>(TDataFile dataFile, List<TDataFileContainer> dataFiles, string channelName) where  TDataFileContainer : IDataFileContainer where TDataFile : IDataFile
    {
	var returnList = new List<double?>();
	var channelProperties = dataFile.GetChannelProperties(channelName);
	if (channelProperties == null)
	{
	    return null;
	}

	foreach (var df in dataFiles)
	{
	    returnList.AddRange(df.GetChannelData(channelProperties));
	}

	return returnList;
    }
    public static IEnumerable<double?> GetChannelData<TDataFileContainer,TDataFile>(TDataFile dataFile, List<TDataFileContainer> dataFiles, string channelName, int lapIndex) where TDataFileContainer : IDataFileContainer where TDataFile : IDataFile
    {
	// Lap reads become time-range reads over all pieces.
	return DataFileHelpers.GetChannelData(channelName, lapIndex,dataFile.LapElapsedTimes, (x, y, z) => GetChannelData(dataFile,dataFiles,x,y,z), dataFile.FileTimeLength);
    }
    public static IEnumerable<double?> GetChannelData<TDataFileContainer,TDataFile>(TDataFile dataFile, List<TDataFileContainer> dataFiles, string channelName, double startTime, double duration)  where TDataFileContainer : IDataFileContainer where TDataFile : IDataFile
    {
	var channelProperties = dataFile.GetChannelProperties(channelName);
	if (channelProperties == null)
	{
	    return null;
	}

	var frequency = channelProperties.Frequency;
	// Calculate the index of the first Sample required
	var normalisedStartSampleIndex = SampleCountHelpers.GetSampleCountBeforeTime(frequency, startTime);
	// Calculate the index of the last sample required
	var normalisedEndSampleIndex = SampleCountHelpers.GetSampleCountBeforeTime(frequency, startTime + duration)-1;
	// Required Sample Count
	var requiredSampleCount = normalisedEndSampleIndex - normalisedStartSampleIndex + 1;
	
	// runningCount is the index of this piece's first sample within the whole run.
	int runningCount = 0;
	List<double?> finalValues = new List<double?>();
	foreach (var df in dataFiles)
	{
	    var fdSampleCount = df.GetNumberOfSamples(channelProperties);
	    var fileStart = runningCount;
	    var fileEnd = (runningCount + fdSampleCount - 1);
	    // Work out if this file matches the required data
 
	    if ((fdSampleCount > 0) && (normalisedStartSampleIndex <= fileEnd) && (fileStart <= normalisedEndSampleIndex))
	    {
		// We have some data that needs to be read from this file.
		var channelData = df.GetChannelData(channelProperties).ToList();
		
		// work out required start index within this file
		var fdStartIndex = Math.Clamp(normalisedStartSampleIndex - fileStart, 0, fdSampleCount-1);
		// work out required end index within this file
		var fdEndIndex = Math.Clamp(fdStartIndex + requiredSampleCount - finalValues.Count -1, 0, fdSampleCount -1);

		// Work out the count of required values
		var fdRequiredCount = fdEndIndex-fdStartIndex+1;
		var fileValues = channelData.GetRange(fdStartIndex, fdRequiredCount);
		finalValues.AddRange(fileValues);
	    }
	    else
	    {
		// Pieces are in time order, so nothing after a piece starting beyond the range can match.
		if (fileStart > normalisedEndSampleIndex)
		{
		    break;
		}
	    }

	    runningCount += fdSampleCount;
	}


	return finalValues;
    }
}
