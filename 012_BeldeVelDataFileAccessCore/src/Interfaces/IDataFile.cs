/*
 * Common view of a loaded data file: metadata, channel and constant descriptions, lap end times
 * and total length. It reads a channel's samples in three ways: the whole channel, one lap by
 * index, or a time window. Close releases whatever the implementation holds.
 */
namespace BeldeVel.DataFileAccess.Core.Interfaces;

public interface IDataFile
{
    IFileProperties FileProperties { get; }
    List<IChannelProperties> ChannelProperties { get; }
    List<IConstantProperties> ConstantProperties { get; }

    IEnumerable<double?> GetChannelData(string channelName);

    IChannelProperties? GetChannelProperties(string channelName);

    double StartTime { get; }
    bool Success { get; }
    string Message { get; }
    string FileName { get; set; }

    IEnumerable<double?> GetChannelData(string channelName, int lapIndex);

    IEnumerable<double?> GetChannelData(string channelName, double startTime, double duration);

    List<double> LapElapsedTimes { get; }
    double FileTimeLength { get; }

    bool ContainsDataForLap(int index);

    void Close();
}
