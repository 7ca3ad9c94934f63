/*
 * Lazily expands a BulkGpsUIUpdateMessage into one GpsUIUpdateMessage per non-null point, each
 * taking the bulk's ReceiveTime. A null message or a null point list yields nothing, and no work
 * runs until enumeration begins.
 */
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

namespace BrivoVik.Core.Definitions.Helpers;

public static class BulkGpsMessageHelper
{
    public static IEnumerable<GpsUIUpdateMessage> ExpandBulkGpsMessage(BulkGpsUIUpdateMessage bulk)
    {
        var points = bulk?.GpsPoints;
        if (points == null)
        {
            yield break;
        }

        foreach (var p in points)
        {
            if (p == null) continue;
            yield return new GpsUIUpdateMessage(p.CarID, p.Latitude, p.Longitude, p.GPSType, p.IsSafetyCar, bulk.ReceiveTime, p.Speed, p.Validity, p.OtherData);
        }
    }
}
