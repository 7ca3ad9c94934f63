using System;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// One session of the laps offered for the trace, with its cars and their laps.
    /// </summary>
    public class GpsQuerySessionsCarsLaps
    {
        public string SessionName { get; set; }

        public string SessionId { get; set; }

        /// <summary>
        /// The session active in the program when the query ran.
        /// </summary>
        public string ActiveSessionId { get; set; }

        public DateTime SessionStartTime { get; set; }

        public List<GpsQueryCarsLaps> CarsLaps { get; set; } = new List<GpsQueryCarsLaps>();
    }
}
