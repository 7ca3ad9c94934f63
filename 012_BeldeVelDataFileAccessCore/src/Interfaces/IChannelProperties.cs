/*
 * Read-only description of one channel: its name, data type, samples per second, sample count,
 * dimension and unit.
 */
using BeldeVel.Core.Units;

namespace BeldeVel.DataFileAccess.Core.Interfaces;

public interface IChannelProperties
{
    string Name { get; }
    eChannelDataType DataType { get; }
    int Frequency { get; }
    int SampleCount { get; }
    eDimension Dimension { get; }
    string Unit { get; }

    bool HasData();
}
