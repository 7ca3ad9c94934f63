/*
 * Evaluates a binary arithmetic, comparison, logical or shift operation over two child nodes of a
 * pcode expression tree. GetData first pulls both children's data, then picks a path by whether
 * each side is a scalar or a vector. Two scalars give a one-element scalar result, and a scalar
 * with a vector applies the scalar to every sample. Two vectors are paired element by element
 * after resampling to a common frequency. The result's structure and frequency are stored in
 * fields during GetData, so DataStructure and Frequency reflect the last evaluation and hold their
 * defaults before the first one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BeldeVel.Core.NETStandard.Helper;

namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    class PcodeOperatorNode : IPcodeNode
    {
        IPcodeNode leftNode;
        IPcodeNode rightNode;
        ePcodeOperator calculation;
        ePIFunctionDataStructure resultStructure;
        /// <summary>
        /// int.MaxValue marks a result with no sampling rate, as for a scalar; it stays so until
        /// GetData sets a vector rate.
        /// </summary>
        int resultFrequency = int.MaxValue;

        public PcodeOperatorNode(IPcodeNode left, IPcodeNode right, ePcodeOperator @operator)
        {
            leftNode = left;
            rightNode = right;
            calculation = @operator;
        }

        public IPcodeNode Left
        {
            get { return leftNode; }
        }

        public IPcodeNode Right
        {
            get { return rightNode; }
        }

        public ePIFunctionDataStructure DataStructure
        {
            get { return resultStructure; }
        }

        public int Frequency
        {
            get { return resultFrequency; }
        }

        public IEnumerable<double?>? GetData(PiDataFile dataFile, System.IO.BinaryReader binaryReader, double startTime, double duration)
        {
            IEnumerable<double?>? left = leftNode.GetData(dataFile,binaryReader,startTime ,duration);
            IEnumerable<double?>? right = rightNode.GetData(dataFile, binaryReader, startTime, duration);

            // If either child fails to deliver data, the whole expression yields null.
            if (left == null || right == null) return null;

            bool isLeftScalar = leftNode.DataStructure == ePIFunctionDataStructure.Scalar;
            bool isRightScalar = rightNode.DataStructure == ePIFunctionDataStructure.Scalar;

            if (isLeftScalar && isRightScalar)
            {
                resultFrequency = int.MaxValue;
                // A scalar child is expected to yield exactly one value; Single throws otherwise.
                double? l = left.Single();
                double? r = right.Single();
                resultStructure = ePIFunctionDataStructure.Scalar;
                return new List<double?>() { CalculateValues(l, r, calculation) };
            }

            resultStructure = ePIFunctionDataStructure.Vector;
            if (isLeftScalar && !isRightScalar)
            {
                resultFrequency = rightNode.Frequency;
                // No reverse flag is needed here: the list overload passes its scalar argument as
                // the first operand, so the constant stays on the left and each right sample stays
                // on the right.
                return CalculateValues(right, left.Single(), calculation);
            }


            if (!isLeftScalar && isRightScalar)
            {
                resultFrequency = leftNode.Frequency;
                // The list overload puts the scalar (here the right operand) first, and reverse
                // swaps the operands back, so Subtraction yields sample minus constant rather than
                // the opposite.
                return CalculateValues(left, right.Single(), calculation, true);
            }


            // Resampling is skipped if either side reports int.MaxValue; Zip then pairs the raw
            // lists and stops at the shorter one.
            if (leftNode.Frequency != int.MaxValue && rightNode.Frequency != int.MaxValue)
            {
                // Both sides are brought to the least common multiple of their rates, e.g. 10 and
                // 25 give 50.
                int resampleFrequency = MathHelpers.LCM(leftNode.Frequency, rightNode.Frequency);
                resultFrequency = resampleFrequency;
                left = MathHelpers.UpSampleListAligned(left, leftNode.Frequency, resampleFrequency, startTime, duration,true,false);
                right = MathHelpers.UpSampleListAligned(right, rightNode.Frequency, resampleFrequency, startTime, duration,true,false);
            }

            return left.Zip(right, CalculateValues);
        }

        /// <summary>
        /// The element is passed as the second operand and the scalar as the first; callers use
        /// reverse to restore the intended order.
        /// </summary>
        private IEnumerable<double?> CalculateValues(IEnumerable<double?> left, double? right, ePcodeOperator calculation,bool reverse = false)
        {
            List<double?> results = new List<double?>(left.Count());
            foreach (var l in left)
            {
                results.Add(CalculateValues(right, l, calculation, reverse));
            }
            return results;
        }

        /// <summary>
        /// Null operands propagate through the lifted arithmetic operators. Comparisons with a null
        /// yield 0, while Compare treats two nulls as equal and yields 1.
        /// </summary>
        private double? CalculateValues(double? left, double? right, ePcodeOperator calculation,bool reverse = false)
        {
            switch (calculation)
            {
                case ePcodeOperator.Multiplication:
                    return left * right;
                case ePcodeOperator.Addition:
                    return left + right;
                case ePcodeOperator.Subtraction:
                    return reverse ? right - left : left - right;
                case ePcodeOperator.Division:

                    // With reverse set, the divisor is left, so the zero check moves with it; a
                    // zero divisor gives NaN instead of infinity.
                    if (reverse)  
                    {
                        if (left == 0) { return double.NaN; }
                        return right/left;
                    }

                    if (right == 0) { return double.NaN; }

                    return left / right;
                case ePcodeOperator.LogicalOr:
                    // Only exactly 1 counts as true, so 2 or null are false.
                    return left == 1 || right == 1 ? 1 : 0;
                case ePcodeOperator.LogicalAnd:
                    return left == 1 && right == 1 ? 1 : 0;
                case ePcodeOperator.Power:
                    if (left == null || right == null) return null;
                    return reverse ? Math.Pow((double)right, (double)left) : Math.Pow((double)left, (double)right);
                case ePcodeOperator.Compare:
                    return left == right ? 1 : 0;
                case ePcodeOperator.GreaterEqual:

                    return reverse ? right >= left ? 1 : 0 : left >= right ? 1 : 0;
                case ePcodeOperator.GreaterThan:

                    return reverse ? right > left ? 1 : 0 : left > right ? 1 : 0;
                case ePcodeOperator.LowerEqual:

                    return reverse ? right <= left ? 1 : 0 : left <= right ? 1 : 0;
                case ePcodeOperator.LowerThan:
                    return reverse ? right < left ? 1 : 0 : left < right ? 1 : 0;
                case ePcodeOperator.ArimeticShiftLeft:
                    // Both operands become integers first: the shifted value becomes a byte, and
                    // values outside 0 to 255 throw; the count is cast to int. E.g. 3 shifted left
                    // by 2 gives 12.
                    return reverse ? System.Convert.ToDouble((System.Convert.ToByte(right) << (int)left.Value ))  : System.Convert.ToDouble((System.Convert.ToByte(left) << (int)right.Value )) ;
                case ePcodeOperator.ArimeticShiftRight:
                    return reverse ? System.Convert.ToDouble(System.Convert.ToByte(right) >> (int)left.Value) : System.Convert.ToDouble(System.Convert.ToByte(left) >> (int)right.Value);
            }
            // Any operator without a case above throws here.
            throw new NotSupportedException($"Operator {this.calculation} is not supported jet!");
        }

        /// <summary>
        /// Matches the two-argument selector Zip expects, using the node's own operator with no
        /// reversal.
        /// </summary>
        private double? CalculateValues(double? left, double? right)
        {
            return CalculateValues(left, right, calculation);
        }
    }
}
