using System.Runtime.InteropServices;

namespace BrivoVik.Core.Definitions.Communication.rF2.rFactor2Data
{
    /// <summary>
    /// Plain stand-in for a block of the rFactor 2 shared-memory layout: it holds the fields the
    /// program reads, not the simulator's full byte layout.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public struct rF2VehScoringCapture
    {
    }
}
