/*
 * Contract for a pcode node that yields nullable samples for a time window and reports its
 * structure and frequency.
 */
using System.Collections.Generic;
using System.IO;

namespace BeldeVel.DataFileAccess.Pi.Pcode
{
    internal interface IPcodeNode
    {
        IEnumerable<double?> GetData(PiDataFile dataFile, BinaryReader binaryReader, double startTime, double duration);
        ePIFunctionDataStructure DataStructure { get; }
        int Frequency { get; }
    }
}
