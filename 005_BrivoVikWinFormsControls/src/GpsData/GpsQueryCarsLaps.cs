/*
 * One car's stored laps from a query; the lap list starts empty, never null.
 */
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.GpsData
{
    public class GpsQueryCarsLaps
    {
        public string CarID { get; set; }

        public List<GpsQueryLapItem> Laps { get; set; } = new List<GpsQueryLapItem>();
    }
}
