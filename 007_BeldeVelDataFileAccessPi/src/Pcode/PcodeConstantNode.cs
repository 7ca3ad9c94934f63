/*
 * Leaf node for a fixed number: it always reports a scalar and answers GetData with a one-element
 * list, ignoring the file, the reader and the time range.
 */
using System.Collections.Generic;
using System.IO;

namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    internal class PcodeConstantNode : IPcodeNode
    {
        private double _constant;

        public ePIFunctionDataStructure DataStructure => ePIFunctionDataStructure.Scalar;

        public int Frequency => int.MaxValue;

        public PcodeConstantNode(double constant)
        {
            _constant = constant;
        }

        public IEnumerable<double?> GetData(PiDataFile dataFile, BinaryReader binaryReader, double startTime, double duration)
        {
            return new List<double?> { _constant };
        }
    }
}
