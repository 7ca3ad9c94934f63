using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BeldeVel.Core.NETStandard.Helper;

namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    /// <summary>
    /// Picks, sample by sample, between two branches depending on a condition.
    /// </summary>
    internal class PcodeIfNode : IPcodeNode
    {
        private IPcodeNode _condition;

        private IPcodeNode _trueNode;

        private IPcodeNode _falseNode;

        private ePIFunctionDataStructure _dataStructure;

        private int _freq = int.MaxValue;

        public IPcodeNode Condition => _condition;

        public IPcodeNode TrueNode => _trueNode;

        public IPcodeNode FalseNode => _falseNode;

        public ePIFunctionDataStructure DataStructure => _dataStructure;

        public int Frequency => _freq;

        public PcodeIfNode(IPcodeNode condition, IPcodeNode trueNode, IPcodeNode falseNode)
        {
            _condition = condition;
            _trueNode = trueNode;
            _falseNode = falseNode;
        }

        public IEnumerable<double?> GetData(PiDataFile dataFile, BinaryReader binaryReader, double startTime, double duration)
        {
            // All three inputs are evaluated first so their DataStructure and Frequency are set
            // before being read below.
            List<double?> list = _condition.GetData(dataFile, binaryReader, startTime, duration).ToList();
            IEnumerable<double?> data = _trueNode.GetData(dataFile, binaryReader, startTime, duration);
            IEnumerable<double?> data2 = _falseNode.GetData(dataFile, binaryReader, startTime, duration);
            bool dataStructureScalarCondition = _condition.DataStructure == ePIFunctionDataStructure.Scalar;
            bool dataStructureScalarTrue = _trueNode.DataStructure == ePIFunctionDataStructure.Scalar;
            bool dataStructureScalarFalse = _falseNode.DataStructure == ePIFunctionDataStructure.Scalar;
            if (dataStructureScalarCondition)
            {
                _dataStructure = ePIFunctionDataStructure.Scalar;
                // Only a condition of exactly 1.0 selects the true branch. Any other value,
                // including null, selects false.
                if (list.Single() == 1.0)
                {
                    _freq = _trueNode.Frequency;
                    return data;
                }
                _freq = _falseNode.Frequency;
                return data2;
            }
            _dataStructure = ePIFunctionDataStructure.Vector;
            double?[] array = data.ToArray();
            double?[] array2 = data2.ToArray();
            double?[] array3 = list.ToArray();
            List<double?> list2 = new List<double?>();
            // Common rate is the LCM of the vector inputs' frequencies. Example: condition at 20
            // and true branch at 50 gives 100.
            int num = _condition.Frequency;
            if (!dataStructureScalarTrue)
            {
                num = MathHelpers.LCM(_condition.Frequency, _trueNode.Frequency);
            }
            if (!dataStructureScalarFalse)
            {
                num = MathHelpers.LCM(num, _falseNode.Frequency);
                // Each vector input is upsampled to the common rate over the same start time and
                // duration, so the indices line up.
                array2 = MathHelpers.UpSampleListAligned(array2, _falseNode.Frequency, num, startTime, duration, true, false).ToArray();
            }
            if (!dataStructureScalarTrue)
            {
                array = MathHelpers.UpSampleListAligned(array, _trueNode.Frequency, num, startTime, duration, true, false).ToArray();
            }
            array3 = MathHelpers.UpSampleListAligned(array3, _condition.Frequency, num, startTime, duration, true, false).ToArray();
            _freq = num;
            // Output length follows the condition. Where a vector branch runs out, the output is
            // null.
            for (int i = 0; i < array3.Length; i++)
            {
                if (array3[i] == 1.0)
                {
                    list2.Add(elementAt(dataStructureScalarTrue, array, i));
                }
                else
                {
                    list2.Add(elementAt(dataStructureScalarFalse, array2, i));
                }
            }
            return list2;
        }

        /// <summary>
        /// A scalar branch supplies the same single value at every index.
        /// </summary>
        private double? elementAt(bool scalar, double?[] list, int i)
        {
            if (scalar)
            {
                return list.Single();
            }
            if (i >= list.Count())
            {
                return null;
            }
            return list[i];
        }
    }
}
