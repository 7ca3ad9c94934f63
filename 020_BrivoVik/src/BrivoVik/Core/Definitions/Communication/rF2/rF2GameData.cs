using BrivoVik.Core.Definitions.Communication.rF2.rFactor2Data;

namespace BrivoVik.Core.Definitions.Communication.rF2;

/// <summary>
/// One consistent copy of rFactor 2's shared-memory scoring buffer, as rF2SDK.ReadGameData reads it.
/// </summary>
public class rF2GameData
{
    public rF2Scoring scoring;
}
