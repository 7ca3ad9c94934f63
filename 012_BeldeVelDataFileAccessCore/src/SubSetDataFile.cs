/*
 * Presents a range of laps from another data file as a file of its own. The constructor first
 * shifts the lap times so the first chosen lap starts at zero. It then builds file properties with
 * the adjusted start lap, and channel views whose sample counts are recomputed for the shorter
 * length. Reading a whole channel calls the original's time-window read with the stored offset and
 * length; lap reads and time-window reads on this class throw NotSupportedException. Constants are
 * shared with the original, and Close closes the original.
 */
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Core;

public class SubSetDataFile : IDataFile
{
    private IDataFile _originalFile;
    public IDataFile OriginalFile {get {return _originalFile;}}
    private double _startOffset;

    private List<IChannelProperties> _subSetChannelProperties = new List<IChannelProperties>();
    public SubSetDataFile(IDataFile originalFile, int? startingLap, int? endLap)
    {
	_originalFile = originalFile;
	
	// Must run before UpdateChannelsSampleCount, which reads the FileTimeLength set here.
	PopulateLapsElapsed(startingLap, endLap);

	_fileProperties = new SubSetFileProperties(originalFile.FileProperties, startingLap);

	_subSetChannelProperties.AddRange(_originalFile.ChannelProperties.Select(x => new SubSetChannelProperties(x)));
	
	UpdateChannelsSampleCount();

    }

    private void UpdateChannelsSampleCount()
    {
	foreach (SubSetChannelProperties subSetChannelProperties in _subSetChannelProperties)
	{
	    subSetChannelProperties.SampleCount = SampleCountHelpers.GetSampleCountBeforeTime(subSetChannelProperties.Frequency, FileTimeLength);
	}
    }

    private void PopulateLapsElapsed(int? startingLap, int? endLap)
    {
	var tempLaps = new List<double>();
	if (_originalFile.LapElapsedTimes.Count > 0)
	{
	    int startPos = 0;
	    int endPos = _originalFile.LapElapsedTimes.Count - 1;
	    // Lap numbers are absolute, so subtracting StartLapNumber gives list positions. Example:
	    // StartLapNumber 3 and startingLap 5 give position 2.
	    if (startingLap.HasValue && startingLap.Value > _originalFile.FileProperties.StartLapNumber)
	    {
		startPos =startingLap.Value - _originalFile.FileProperties.StartLapNumber;
	    }

	    // An end lap at or past the original's last lap number keeps the last position. Example:
	    // StartLapNumber 3 with 6 laps ends at lap 8, and endLap 6 gives position 3.
	    if (endLap.HasValue && endLap.Value < _originalFile.LapElapsedTimes.Count + _originalFile.FileProperties.StartLapNumber - 1)
	    {
		endPos = endLap.Value - _originalFile.FileProperties.StartLapNumber;
	    }

	    if (startPos > 0)
	    {
		// The chosen range begins where the previous lap ended. Example: times [60, 125, 190] with
		// startPos 1 and endPos 2 give offset 60, laps [65, 130] and length 130.
		_startOffset = _originalFile.LapElapsedTimes[startPos - 1];
	    }
	    
	    for (int i = startPos; i <= endPos ; i++)
	    {
		tempLaps.Add(_originalFile.LapElapsedTimes[i] - _startOffset );
	    }
	
	    FileTimeLength = _originalFile.LapElapsedTimes[endPos] - _startOffset;
	}


	// With no laps in the original, the offset and FileTimeLength both stay 0, so the channel
	// sample counts are computed for time 0.
	StartTime = _originalFile.StartTime +_startOffset;
	LapElapsedTimes = tempLaps;
    }

    private IFileProperties _fileProperties;
    public IFileProperties FileProperties {get {return _fileProperties;}}
    public List<IChannelProperties> ChannelProperties {get{return _subSetChannelProperties;}}
    public List<IConstantProperties> ConstantProperties { get { return _originalFile.ConstantProperties; } }

    public bool ContainsDataForLap(int index)
    {
	return LapElapsedTimes.Count > index;
    }


    public double StartTime { get; internal set; }
    public bool Success => true;
    public string Message { get; set; }
    public List<double> LapElapsedTimes { get; set; }
    public double FileTimeLength { get; internal set; }
    public string FileName { get; set; }

    public void Close()
    {
	_originalFile.Close();
    }

    public IEnumerable<double?> GetChannelData(string channelName)
    {
	// Reads FileTimeLength seconds of the original's samples, starting at _startOffset, so only
	// the chosen laps' data is returned.
	return _originalFile.GetChannelData(channelName, _startOffset, FileTimeLength);
    }

    public IEnumerable<double?> GetChannelData(string channelName, int lapIndex)
    {
	throw new NotSupportedException();
    }

    public IEnumerable<double?> GetChannelData(string channelName, double startTime, double duration)
    {
	throw new NotSupportedException();
    }

    public IChannelProperties? GetChannelProperties(string channelName)
    {
	return _subSetChannelProperties.FirstOrDefault(x => x.Name == channelName);
    }
}
