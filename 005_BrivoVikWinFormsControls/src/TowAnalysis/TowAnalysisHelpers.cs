/*
 * Stores a car's tow crossing and, when it is a faster rolling lap taken with at least the
 * threshold gap to the car in front, makes it the car's best no-tow lap and re-ranks every car by
 * that best.
 */
using System.Collections.Generic;
using System.Linq;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;


namespace BrivoVik.WinFormsControls.TowAnalysis;

public static class TowAnalysisHelpers
{
    public static void UpdateNoTowPositions (IEnumerable<ITowAnalysisDataContainer> list)
    {
        // Ascending, so the fastest best gets position 1 and cars cleared to double.MaxValue sort
        // last. E.g. bests of 80.1 and 79.5 give positions 2 and 1.
        var order = list.OrderBy(x => x.BestNoTow.Value);
        var pos = 1;
        
        foreach (var item in order)
        {
            // Only positions that changed are written.
            if (pos == item.NoTowPosition.Value)
            {
                pos++;
                continue;
            }
            
            item.NoTowPosition.SetValue(pos);
            pos++;
        }
    }

    public static bool HandleTowRawCrossingUIUpdateMessage(TowRawCrossingUIUpdateMessage message,
                                                    IEnumerable<ITowAnalysisDataContainer> list,
                                                    double threshold)
    {
        var car = list.FirstOrDefault(x => x.CarID == message.ItemID);

        if (car == null)
        {
            return false;
        }

        car.AddCrossing(message.RawCrossing);

        // A gap of double.MaxValue means no gap was measured, so such a crossing never counts as a
        // no-tow lap.
        var rollingLap = car.BestNoTow.Value;
        
        // check if new rolling lap, it is in it's best rolling lap
        if (message.RawCrossing.RollingLapTime < rollingLap 
         && message.RawCrossing.MinimumRollingGapInFront != double.MaxValue 
         && message.RawCrossing.MinimumRollingGapInFront >= threshold)
        {
            car.BestNoTow.SetValue(message.RawCrossing.RollingLapTime);
            TowAnalysisHelpers.UpdateNoTowPositions(list);

            return true;
        }

        return false;
    }
}
