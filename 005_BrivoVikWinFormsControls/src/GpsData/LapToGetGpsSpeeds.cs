using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// A stored lap picked for the trace: where it comes from, and its GPS points once loaded.
    /// </summary>
    public class LapToGetGpsSpeeds
    {
        public string SessionID { get; set; }

        public string SessionName { get; set; }

        public string CarID { get; set; }

        public string LapID { get; set; }

        public int LapNumber { get; set; }

        public double LapTime { get; set; }

        /// <summary>
        /// Shift of the lap along the X axis, moved one unit a click.
        /// </summary>
        public double Offset { get; set; }

        public List<LapGpsDataPoint> Points { get; set; } = new List<LapGpsDataPoint>();
    }
}
