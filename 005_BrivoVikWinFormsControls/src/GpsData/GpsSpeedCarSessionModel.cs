using System;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// A car's laps in one session, in lap order, with its best lap once one is known.
    /// </summary>
    public class GpsSpeedCarSessionModel
    {
        public List<GpsSpeedLapModel> Laps { get; } = new List<GpsSpeedLapModel>();

        public Guid BestLapId { get; set; }

        /// <summary>
        /// Null until a best lap message for the car arrives.
        /// </summary>
        public double? BestLapTime { get; set; }
    }
}
