/*
 * Converts a length over a time into km/h or mph, and miles into metres.
 */
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.Core.Definitions.Helpers;

public static class CalculationHelpers
{
    public static double ConvertTimeToSpeed(double aValue, double length, eUnitsScheme unitScheme)
    {
        // Example: 5000 over 100 gives 50, then 180 for Metric or about 111.85 otherwise; a zero
        // time with a positive length gives Infinity.
        aValue = (length / aValue);
            
            
        if (unitScheme == eUnitsScheme.Metric)
        {
            aValue = aValue * 3.6;
        }
        else
        {
            aValue = aValue * 2.23694;
        }

        return aValue;
    }
    
    public static double ConvertMilesToMeters(double miles)
    {
        // 1 mile = 1609.344 meters
        return miles * 1609.344;
    }
}
