/*
 * Channel view over another channel's description. Name, type, frequency, dimension, unit and data
 * presence all come from the original channel. SampleCount is stored here instead, so it can
 * differ from the original's count for a shorter time span.
 */
using BeldeVel.Core.Units;
using BeldeVel.DataFileAccess.Core.Interfaces;

namespace BeldeVel.DataFileAccess.Core;

public class SubSetChannelProperties : IChannelProperties
{
    private IChannelProperties _originalChannel;
    public SubSetChannelProperties(IChannelProperties originalChannel)
    {
	_originalChannel = originalChannel;
    }
    public string Name { get {return _originalChannel.Name;} }
    public eChannelDataType DataType { get{return _originalChannel.DataType;} }
    public int Frequency {get{return _originalChannel.Frequency;}}
    public int SampleCount { get; set; }// Will be changed outwith this instance.
    public eDimension Dimension { get{return _originalChannel.Dimension;} }
    public string Unit { get{return _originalChannel.Unit;} }

    public bool HasData()
    {
	return _originalChannel.HasData();
    }
}
