using BrivoVik.Core.Definitions.DataContainers;

namespace BrivoVik.Core.Definitions.Helpers;

public class TrackGhostsHelpers
{
    /// <summary>
    /// double.MaxValue marks the refill and fuel times as unset, and they are then skipped.
    /// Example: offset 2, multiplier 0.5, 10 laps and an included pit loss of 30 give 37.
    /// </summary>
    public static double GetGhostTime(CustomGhost ghost, int nLaps, double pitTimeLoss, double fuelTime, double aGtpGtdRefillTime)
    {
        double pitRefillOffset = 0;
            
        if (ghost.IncludePitLaneLoss)
        {
            pitRefillOffset += pitTimeLoss;
        }

        if (ghost.IncludeGTPGTDRefillTime && aGtpGtdRefillTime != double.MaxValue)
        {
            pitRefillOffset += aGtpGtdRefillTime;
        }
            
        if (ghost.IsRefuel && fuelTime != Double.MaxValue)
        {
            pitRefillOffset += fuelTime;
        }

        double ghostOffset = ghost.Offset + (nLaps * ghost.Multiplier);
            
        return pitRefillOffset + ghostOffset;
    }

    /// <summary>
    /// -1 from the track item becomes double.MaxValue, the unset marker that GetGhostTime skips.
    /// </summary>
    public static double GetFuelTimeForCustomGhost(bool aRefuelCompensatedPitTimesEnabled,
        bool aRefuelRatesAvailable, double aRefuelTimeFromTrackItem, bool aTimeLostEnabled, double aTimeLostForFuelOnly)
    {
        // Distinguish three cases 
        //
        // 1. If compensate by fuel is turned on and refuel rates are available, use the refuel time from the track item
        //
        // 2. Otherwise, if the time lost value is turned on and positive, use it as it's considered fuel only.
        //
        // 3. If 1 and 2 do not apply, fall back to the refuel time from the track item, which is
        //    MaxValue when it is not set

        double fuelTime = aRefuelTimeFromTrackItem == -1 ? Double.MaxValue : aRefuelTimeFromTrackItem;

        if (aRefuelCompensatedPitTimesEnabled & aRefuelRatesAvailable)
            return fuelTime;

        if (aTimeLostEnabled && aTimeLostForFuelOnly > 0)
            return aTimeLostForFuelOnly;

        return fuelTime;
    }
}
