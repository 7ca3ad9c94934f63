/*
 * Gap update kinds; Unknown is zero, and Normal and eGUT_Normal are separate values that do not
 * compare equal.
 */
namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public enum eGapUpdateType
    {
        Unknown,
        AtSectorCrossing,
        AtStartFinish,
        BehindLeader,
        eGapUpdateLapSector,
        eGapUpdateSessionTime,
        eGUT_Normal,
        LapTime,
        Normal,
        SectorTime,
        Update,
    }
}
