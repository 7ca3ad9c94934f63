/*
 * Mutable channel description that also holds the channel's samples in memory; HasData is true
 * only when ChannelData has at least one entry, whatever SampleCount says.
 */
using BeldeVel.Core.Units;
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Core;

public class ChannelProperties : IChannelProperties
{
    public string Name { get; set; }
    public eChannelDataType DataType { get; set; }
    public int Frequency { get; set; }
    public List<double?> ChannelData { get; set; } = new();
    public int SampleCount { get; set; }
    public eDimension Dimension { get; set; }
    public string Unit { get; set; }

    public bool HasData()
    {
        return ChannelData.Count > 0;
    }
}
