/*
 * Applies a polynomial to every value its single child node produces and passes the child's
 * structure and frequency through unchanged. Coefficients are ordered by ascending power.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    internal class PcodePolinomialNode : IPcodeNode
    {
        private List<double> coeff = new();
        private IPcodeNode valuesNode;

        public PcodePolinomialNode(List<double> coefficients,IPcodeNode valuesNode)
        {
            this.valuesNode = valuesNode;
            coeff = coefficients;
        }

        public IPcodeNode ValuesNode { get { return valuesNode; } }

        public ePIFunctionDataStructure DataStructure => valuesNode.DataStructure;

        public int Frequency => valuesNode.Frequency;

        public IEnumerable<double?>? GetData(PiDataFile dataFile, System.IO.BinaryReader binaryReader, double startTime, double duration)
        {
            var values = valuesNode.GetData(dataFile,binaryReader, startTime, duration);
            if (values == null) return null;

            var results = new List<double?>();
            foreach (var val in values)
            {
                results.Add(CalculatePolynomial(val));
            }

            return results;
        }

        private double? CalculatePolynomial(double? val)
        {
            // A missing sample or an empty coefficient list gives a null element, so the output
            // keeps the input's length.
            if (!val.HasValue || !coeff.Any()) return null;

            double result = 0;
            int pow = 0;
            // Computes c0 + c1·x + c2·x² and so on; e.g. coefficients [1, 2, 3] at x = 2 give 1 +
            // 4 + 12 = 17.
            foreach (var c in coeff)
            {
                result = result + (System.Math.Pow(val.Value,pow) * c);
                pow++;
            }
            return result;
        }
    }
}
