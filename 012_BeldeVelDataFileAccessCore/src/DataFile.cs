/*
 * In-memory data file whose channels are ChannelProperties objects that keep their samples in
 * lists. Lap reads cut a channel's full list using LapElapsedTimes, which are cumulative times in
 * seconds where entry i ends lap i. Each time is turned into a sample position by multiplying it
 * by the channel's frequency. The first lap read of a channel caches its full list in _dataLookUp.
 */
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Core;

public class DataFile : IDataFile
{
    public IFileProperties FileProperties { get; set; } = new FileProperties();
    public List<IChannelProperties> ChannelProperties { get{return _channelProperties;} }
    public List<IConstantProperties> ConstantProperties { get; set; }


    private List<IChannelProperties> _channelProperties = new List<IChannelProperties>();

    private Dictionary<string, IEnumerable<double?>> _dataLookUp = new Dictionary<string, IEnumerable<double?>>();

    /// <summary>
    /// Time in seconds from file creation to start of first lap
    /// </summary>
    public double StartTime { get; set; }
    public bool Success { get; set; }
    public string Message { get; set; }
    public List<double> LapElapsedTimes { get; set; }
    public double FileTimeLength { get; set; }
    public string FileName { get; set; }
    public bool ContainsDataForLap(int index)
    {
	return LapElapsedTimes.Count > index;
    }
    
    public void Close()
    {
    }

    
    public IEnumerable<double?> GetChannelData(string channelName)
    {
	// Single throws if no channel, or more than one channel, has this name; the cast throws if the
	// match is not a ChannelProperties.
	return ((ChannelProperties)_channelProperties.Single(x => x.Name == channelName)).ChannelData;
    }
    
    public virtual IEnumerable<double?> GetChannelData(string channelName, int lapIndex)
    {
	var startOffset = 0.0;
	if (lapIndex > 0)
	{
	    startOffset = LapElapsedTimes[lapIndex - 1];
	}

	var frequency = _channelProperties.Single(x => x.Name == channelName).Frequency;

	// Example: lap 1 with LapElapsedTimes [60.0, 125.5] at 10 Hz gives positions 600 and 1255, and
	// the range excludes the end position.
	var startPos = (int)(startOffset * frequency);
	var endPos = (int)(LapElapsedTimes[lapIndex] * frequency);

	if (!_dataLookUp.ContainsKey(channelName))
	{
	    _dataLookUp[channelName] = GetChannelData(channelName);
	}

	return _dataLookUp[channelName].Take(new Range(startPos, endPos));
    }
    
    public IEnumerable<double?> GetChannelData(string channelName, double startTime, double duration)
    {
	throw new NotSupportedException();
    }

    public IChannelProperties? GetChannelProperties(string channelName)
    {
	return _channelProperties.FirstOrDefault(x => x.Name == channelName);
    }
}
