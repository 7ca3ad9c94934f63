/*
 * Conditional node that chooses between two branches. All three children are evaluated first. With
 * a scalar condition, the whole result of one branch is returned. Otherwise the condition and any
 * vector branches are upsampled to a common rate, and the branch is chosen sample by sample. Only
 * a condition value of exactly 1.0 selects the true branch, and anything else, null included,
 * selects the false branch.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BeldeVel.Core.NETStandard.Helper;

namespace BeldeVel.DataFileAccess.Pi.Pcode
{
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
            List<double?> conditionData = _condition.GetData(dataFile, binaryReader, startTime, duration).ToList();
            IEnumerable<double?> trueData = _trueNode.GetData(dataFile, binaryReader, startTime, duration);
            IEnumerable<double?> falseData = _falseNode.GetData(dataFile, binaryReader, startTime, duration);
            // These are read after the three GetData calls, because the nodes shown here set their
            // DataStructure while producing data.
            bool dataStructureScalarCondition = _condition.DataStructure == ePIFunctionDataStructure.Scalar;
            bool dataStructureScalarTrue = _trueNode.DataStructure == ePIFunctionDataStructure.Scalar;
            bool dataStructureScalarFalse = _falseNode.DataStructure == ePIFunctionDataStructure.Scalar;
            if (dataStructureScalarCondition)
            {
                // A null scalar compares unequal to 1.0 and so falls to the false branch.
                if (conditionData.Single() == 1.0)
                {
                    _dataStructure = _trueNode.DataStructure;
                    _freq = _trueNode.Frequency;
                    return trueData;
                }
                _dataStructure = _falseNode.DataStructure;
                _freq = _falseNode.Frequency;
                return falseData;
            }
            _dataStructure = ePIFunctionDataStructure.Vector;
            double?[] trueValues = trueData.ToArray();
            double?[] falseValues = falseData.ToArray();
            double?[] conditionValues = conditionData.ToArray();
            List<double?> result = new List<double?>();
            // The common rate is the LCM of the condition's frequency and that of each vector
            // branch, and scalar branches are left out. Example: a condition at 10 Hz, a true
            // branch at 25 Hz and a scalar false branch give LCM(10, 25) = 50, and only the
            // condition and true values are upsampled to 50.
            int commonFrequency = _condition.Frequency;
            if (!dataStructureScalarTrue)
            {
                commonFrequency = MathHelpers.LCM(_condition.Frequency, _trueNode.Frequency);
            }
            if (!dataStructureScalarFalse)
            {
                commonFrequency = MathHelpers.LCM(commonFrequency, _falseNode.Frequency);
                falseValues = MathHelpers.UpSampleListAligned(falseValues, _falseNode.Frequency, commonFrequency, startTime, duration, true, false).ToArray();
            }
            if (!dataStructureScalarTrue)
            {
                trueValues = MathHelpers.UpSampleListAligned(trueValues, _trueNode.Frequency, commonFrequency, startTime, duration, true, false).ToArray();
            }
            conditionValues = MathHelpers.UpSampleListAligned(conditionValues, _condition.Frequency, commonFrequency, startTime, duration, true, false).ToArray();
            _freq = commonFrequency;
            // The loop length follows the upsampled condition; a vector branch shorter than that
            // gives null for the remaining samples through elementAt.
            for (int i = 0; i < conditionValues.Length; i++)
            {
                if (conditionValues[i] == 1.0)
                {
                    result.Add(elementAt(dataStructureScalarTrue, trueValues, i));
                }
                else
                {
                    result.Add(elementAt(dataStructureScalarFalse, falseValues, i));
                }
            }
            return result;
        }

        /// <summary>
        /// A scalar branch answers every index with its single value.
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
