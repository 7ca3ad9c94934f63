/*
 * Kind of gap: LapGap, which is zero and so the default, or PitGap.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum eTowLapGapType
    {
        LapGap,
        PitGap,
    }
}
