/*
 * Tree node that evaluates its child and returns absolute values. A scalar child gives a
 * one-element scalar result, and a vector child gives one output per input sample with nulls kept
 * in place. DataStructure is set only inside GetData, so it holds a meaningful value only after
 * GetData has run.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    internal class PcodeAbsNode : IPcodeNode
    {
        private IPcodeNode _values;

        private ePIFunctionDataStructure _dataStructure;

        private int _freq = int.MaxValue;

        public IPcodeNode Values => _values;

        public ePIFunctionDataStructure DataStructure => _dataStructure;

        public int Frequency => _freq;

        public PcodeAbsNode(IPcodeNode values)
        {
            _values = values;
            // When the child is a plain file channel, its frequency is known before any data is
            // read; otherwise Frequency stays int.MaxValue until GetData runs on a vector child.
            if (_values is PcodeChannelNode { Channel: PiChannelProperties channel })
            {
                _freq = channel.Frequency;
            }
        }

        public IEnumerable<double?> GetData(PiDataFile dataFile, BinaryReader binaryReader, double startTime, double duration)
        {
            List<double?> input = _values.GetData(dataFile, binaryReader, startTime, duration).ToList();
            if (_values.DataStructure == ePIFunctionDataStructure.Scalar)
            {
                _dataStructure = ePIFunctionDataStructure.Scalar;
                // Single throws unless the scalar child returned exactly one element, and .Value
                // throws if that element is null.
                return new List<double?> { Math.Abs(input.Single().Value) };
            }
            _freq = _values.Frequency;
            List<double?> result = new List<double?>();
            foreach (double? item in input)
            {
                if (!item.HasValue)
                {
                    result.Add(null);
                }
                else
                {
                    result.Add(Math.Abs(item.Value));
                }
            }
            _dataStructure = ePIFunctionDataStructure.Vector;
            return result;
        }

        /// <summary>
        /// Returns the single element for a scalar; otherwise returns element i, and throws when i
        /// is past the end.
        /// </summary>
        private double sliceValue(bool scalar, List<double> list, int i)
        {
            if (scalar)
            {
                return list.Single();
            }
            if (i >= list.Count())
            {
                throw new Exception($"Slice i: {i} beyond count of converted elements: {list.Count()}");
            }
            return list[i];
        }
    }
}
