/*
 * Leaf node that supplies the samples of one channel found by name. The channel is attached after
 * construction through Channel, whose setter also copies the channel's frequency. GetData then
 * either reads a stored channel from the file, converting units when it can, or evaluates a
 * computed pcode channel. In both cases it records the resulting DataStructure for parent nodes to
 * read.
 */
using BeldeVel.Core.NETStandard.Helpers.DisplayQuantity;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    internal class PcodeChannelNode : IPcodeNode
    {
        private string _channelName;

        private ePIFunctionDataStructure _dataStructure;

        private IPiChannel _channel;

        private int _freq = int.MaxValue;

        public string ChannelName => _channelName;

        public ePIFunctionDataStructure DataStructure => _dataStructure;

        public int Frequency => _freq;

        public int SampleCount => _channel.SampleCount;

        public IPiChannel Channel
        {
            get
            {
                return _channel;
            }
            set
            {
                // The setter reads Frequency from the value, so it must not be given null.
                _channel = value;
                _freq = _channel.Frequency;
            }
        }

        public PcodeChannelNode(string channelName)
        {
            _channelName = channelName;
        }

        public IEnumerable<double?> GetData(PiDataFile dataFile, BinaryReader binaryReader, double startTime, double duration)
        {
            if (Channel is PiChannelProperties { } piChannelProperties)
            {
                _dataStructure = ePIFunctionDataStructure.Vector;
                IEnumerable<double?> channelDataEnumerable = PiFileHelpers.GetChannelDataEnumerable(piChannelProperties, dataFile, binaryReader, startTime, duration);
                // Conversion applies only when the channel has a unit, its dimension is listed in
                // DimensionInfo and that dimension has a default unit; otherwise samples are
                // returned as stored.
                if (!string.IsNullOrEmpty(piChannelProperties.Unit) && DimensionInfo.ContainsKey(piChannelProperties.Dimension))
                {
                    string defaultUnitForDimension = piChannelProperties.Dimension.GetDefaultUnitForDimension();
                    if (!string.IsNullOrEmpty(defaultUnitForDimension))
                    {
                        // ToList runs the conversion once, here, rather than each time the caller
                        // enumerates the result.
                        return channelDataEnumerable.Select(delegate (double? item)
                        {
                            // Converts between the dimension's default unit and the channel's
                            // unit. If no value comes back, the raw sample is kept. A null sample
                            // stays null.
                            double? doubleValue = item.HasValue ? UnitConversionHelpers.ConvertToDisplayValue(item.Value, defaultUnitForDimension, piChannelProperties.Unit) : (double?)null;
                            double? result;
                            double? value;
                            if (doubleValue.HasValue)
                            {
                                value = doubleValue;
                                result = value;
                            }
                            else
                            {
                                value = item;
                                result = value;
                            }

                            return result;
                        }).ToList();
                    }
                }
                return channelDataEnumerable.ToList();
            }
            if (Channel is PiPcodeChannelProperties piPcodeChannelProperties)
            {
                IEnumerable<double?> data = piPcodeChannelProperties.GetData(dataFile, binaryReader, startTime, duration);
                // A computed channel takes the structure of its root node; without a root node the
                // previous value is kept.
                _dataStructure = piPcodeChannelProperties.RootNode?.DataStructure ?? _dataStructure;
                return data;
            }
            // A channel that was never attached yields null, and any other channel type throws.
            if (Channel == null)
            {
                return null;
            }
            throw new System.Exception("Unknown channel type of channel: " + _channelName);
        }
    }
}
