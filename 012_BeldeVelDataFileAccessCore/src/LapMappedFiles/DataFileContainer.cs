/*
 * Wraps one data file, or a gap with no file, as a segment whose channel samples can be joined
 * with other segments. With no file, a channel reads as Frequency × TimeLength null samples, so a
 * missing segment still fills its time span. Subclasses supply the time length of a real file.
 */
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Core.LapMappedFiles;

public interface IDataFileContainer
{
    IEnumerable<double?> GetChannelData(IChannelProperties channelProperties);
    
    int GetNumberOfSamples(IChannelProperties channelProperties);
}

public abstract class DataFileContainer<TDataFile>: IDataFileContainer where TDataFile : IDataFile
{
    
    protected abstract double GetTimeLength(TDataFile dataFile);
    protected DataFileContainer(double timeLength)
    {
	TimeLength = timeLength;
    }
    
    protected DataFileContainer(TDataFile dataFile)
    {
	DataFile = dataFile;
	// The abstract GetTimeLength is called from the base constructor, so the subclass override
	// runs before the subclass's own constructor body.
	TimeLength = GetTimeLength(dataFile);
    }

    public TDataFile? DataFile { get; set; }
    public double TimeLength { get; protected set; }

    
    public virtual IEnumerable<double?> GetChannelData(IChannelProperties channelProperties)
    {
	// Example: with no file, a 20 Hz channel over 2.5 s gives 50 nulls; the product is truncated
	// to an int.
	return DataFile == null ? Enumerable.Repeat<double?>(null, (int)(channelProperties.Frequency * TimeLength)) : DataFile.GetChannelData(channelProperties.Name);
    }

    public void CloseDataFile()
    {
	DataFile?.Close();
    }

    public int GetNumberOfSamples(IChannelProperties channelProperties)
    {
	return DataFile == null ? (int)(channelProperties.Frequency * TimeLength) : DataFile.GetChannelProperties(channelProperties.Name).SampleCount;
    }
}
