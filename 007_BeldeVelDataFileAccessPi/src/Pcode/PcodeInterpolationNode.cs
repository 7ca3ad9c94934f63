/*
 * Maps each sample of a child node through a lookup table of index/value pairs. With
 * eExtrapolationType.Hold the output is the value of the last point whose index is at or below the
 * sample. With any other type it interpolates linearly between neighbouring points. Outside the
 * table, Interpolate clamps to the end values, while any other type extends the end segments. A
 * one-entry table returns its value as a scalar without reading the child.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    internal class PcodeInterpolationNode : IPcodeNode
    {
        private struct XYPoint
        {
            public double XValue;

            public double YValue;

            public XYPoint(double xValue, double yValue)
            {
                XValue = xValue;
                YValue = yValue;
            }
        }

        private IPcodeNode _valueNode;

        private eExtrapolationType _interpolationType;

        private List<double> _values;

        private List<double> _indexes;

        private List<XYPoint> _XYValues = new List<XYPoint>();

        private ePIFunctionDataStructure _dataStructure;

        private int _freq = int.MaxValue;

        public IPcodeNode ValueNode => _valueNode;

        public ePIFunctionDataStructure DataStructure => _dataStructure;

        public int Frequency => _freq;

        public PcodeInterpolationNode(IPcodeNode valueNode, eExtrapolationType interpolationType, List<double> indexes, List<double> values)
        {
            _valueNode = valueNode;
            _interpolationType = interpolationType;
            _indexes = indexes;
            _values = values;
            // indexes and values are paired by position, so values needs at least as many entries
            // as indexes.
            for (int i = 0; i < indexes.Count; i++)
            {
                _XYValues.Add(new XYPoint(indexes[i], values[i]));
            }
        }

        public IEnumerable<double?> GetData(PiDataFile dataFile, BinaryReader binaryReader, double startTime, double duration)
        {
            if (_values.Count() == 1)
            {
                _dataStructure = ePIFunctionDataStructure.Scalar;
                return new List<double?> { _values.Single() };
            }
            IEnumerable<double?> data = _valueNode.GetData(dataFile, binaryReader, startTime, duration);
            // Frequency is taken from the child before the scalar check, so it is set for both
            // result shapes.
            _freq = _valueNode.Frequency;
            if (_valueNode.DataStructure == ePIFunctionDataStructure.Scalar)
            {
                _dataStructure = ePIFunctionDataStructure.Scalar;
                return new List<double?> { valueNodeItemToResult(data.Single()) };
            }
            List<double?> list = new List<double?>();
            foreach (double? item in data)
            {
                // Null and NaN samples are kept as null, so the output stays the same length as
                // the input.
                if (item.HasValue && !double.IsNaN(item.Value))
                {
                    list.Add(valueNodeItemToResult(item));
                }
                else
                {
                    list.Add(null);
                }
            }
            _dataStructure = ePIFunctionDataStructure.Vector;
            return list;
        }

        private double? valueNodeItemToResult(double? value)
        {
            if (!value.HasValue)
            {
                return null;
            }
            if (_interpolationType == eExtrapolationType.Hold)
            {
                return getValueForXValueRecursive(_XYValues, value.Value);
            }
            // For ascending indexes this picks the greatest index not above the value;
            // LastOrDefault gives 0 when none qualifies, so the Any check marks that case with -1.
            // Example with indexes 0, 10, 20 and values 0, 100, 50: a sample of 15 gives num 1 and
            // 100 + (15 - 10) * (50 - 100) / 10 = 75.
            double item = _indexes.LastOrDefault((double l) => l <= value);
            int num = _indexes.Any((double l) => l <= value) ? _indexes.IndexOf(item) : -1;
            // At or past the last index, Interpolate clamps to the last value (25 gives 50), and
            // other types extend the last segment (25 gives 100 + 15 * -50 / 10 = 25).
            if (num != -1 && item == _indexes.Last())
            {
                if (_interpolationType == eExtrapolationType.Interpolate)
                {
                    return _values.Last();
                }
                return interpolate(_indexes[num - 1], _indexes[num], _values[num - 1], _values[num], value.Value);
            }
            // Below the first index, Interpolate clamps to the first value (-5 gives 0), and other
            // types extend the first segment (-5 gives -50).
            if (num == -1)
            {
                if (_interpolationType == eExtrapolationType.Interpolate)
                {
                    return _values.First();
                }
                return interpolate(_indexes[0], _indexes[1], _values[0], _values[1], value.Value);
            }
            return interpolate(_indexes[num], _indexes[num + 1], _values[num], _values[num + 1], value.Value);
        }

        private double interpolate(double x1, double x2, double y1, double y2, double x)
        {
            return y1 + (x - x1) * (y2 - y1) / (x2 - x1);
        }

        private static double getValueForXValueRecursive(List<XYPoint> tuples, double xValue)
        {
            if (tuples == null || tuples.Count == 0)
            {
                throw new ArgumentException("The list cannot be null or empty.");
            }
            // Scans from the end so that the last point with X not above xValue wins, and returns
            // the first Y when the value is below every X; with the table above, 15 gives 100 and
            // -5 gives 0.
            for (int num = tuples.Count - 1; num >= 0; num--)
            {
                if (xValue >= tuples[num].XValue)
                {
                    return tuples[num].YValue;
                }
            }
            return tuples[0].YValue;
        }
    }
}
